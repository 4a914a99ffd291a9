/*
 * Reads an EC private key from an SshBuffer: after two leading reads, a curve name mapped to an
 * OID and then the private scalar. No public point is read, so Initialize builds a private key
 * with null coordinates and no public key.
 */
using System;

namespace RssDataProvider
{
	internal sealed class EcSshPublicKeyBlob : EcKeyBase
	{
		public EcSshPublicKeyBlob(byte[] data, string provider)
		{
			string curveOid = null;
			SshBuffer buffer = null;
			try
			{
				buffer = new SshBuffer(data);
				buffer.pL();
				buffer.pL();
				curveOid = EcKeyBase.CurveNameToOid(buffer.pu());
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			// An unrecognised curve name leaves a null OID at this point.
			CurveIdentifier = EcCurveUtilities.T(curveOid);
			try
			{
				PrivateScalar = new KeyInteger(1, buffer.pj());
			}
			catch (Exception)
			{
				string text = "Error decoding key: password was incorrect.";
				throw new FtpException2(280, text);
			}
			Initialize(provider);
		}
	}
}
