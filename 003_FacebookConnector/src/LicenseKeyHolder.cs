/*
 * Wraps key bytes as a License: LicenseKey passes the whole array to LicenseHelper.A, and once
 * Dispose clears it, LicenseKey returns an empty string.
 */
using System;
using System.ComponentModel;

namespace FacebookConnector
{
	internal sealed class LicenseKeyHolder : License
	{
		public byte[] KeyBytes;

		public LicenseKeyHolder(byte[] b)
		{
			KeyBytes = b;
		}

		public override String LicenseKey
		{
			get
			{
				if (KeyBytes == null)
				{
					return "";
				}
				return LicenseHelper.A(KeyBytes, 0, KeyBytes.Length);
			}
		}

		public override void Dispose()
		{
			KeyBytes = null;
		}
	}
}
