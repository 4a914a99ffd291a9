using System;
using System.ComponentModel;

namespace SshTransport
{
	/// <summary>
	/// The licence a LicenseProvider hands out; holds the key bytes it was made from (none for a
	/// licence that was not found).
	/// </summary>
	internal sealed class LicenseData : License
	{
		private readonly byte[] key;

		public LicenseData(byte[] key)
		{
			this.key = key;
		}

		public override string LicenseKey
		{
			get { return key == null ? null : System.Text.Encoding.Default.GetString(key).TrimEnd('\0'); }
		}

		public override void Dispose()
		{
		}
	}

	/// <summary>
	/// The product's licence check. The vendor's validator is not part of this source, so this one
	/// accepts no key: every status request is refused, no OEM key verifies, and no runtime key
	/// is handed out.
	/// </summary>
	internal static class LicenseKeyValidator
	{
		public static bool VerifyOemKey(string key)
		{
			return false;
		}

		/// <summary>Checks a runtime key; refuses every key.</summary>
		public static string GetLicenseStatus(int product, Type type, string runtimeKey, ref int daysLeft)
		{
			daysLeft = -1;
			throw new LicenseException(type, null, "No valid license was found for " + type.Name + ".");
		}

		/// <summary>Looks up the installed licence; none is installed.</summary>
		public static string GetLicenseStatus(int product, Type type, ref int daysLeft)
		{
			daysLeft = -1;
			throw new LicenseException(type, null, "No valid license was found for " + type.Name + ".");
		}

		/// <summary>Description of the installed licence; none is installed.</summary>
		public static string D()
		{
			return null;
		}

		/// <summary>Serial number of the installed licence; none is installed.</summary>
		public static string G(string product, string type, string key)
		{
			throw new LicenseException(typeof(LicenseKeyValidator), null, "No license is installed.");
		}

		/// <summary>The schema scripts licensed with the product; there are none.</summary>
		public static ProviderSchema H()
		{
			return null;
		}

		/// <summary>0 for a valid runtime key; every key is invalid here.</summary>
		public static int GetRuntimeKeyStatus(int product, string runtimeKey)
		{
			return -1;
		}
	}

	/// <summary>
	/// Identifies this machine for licensing: b gives a hash of the machine name as hex.
	/// </summary>
	internal static class NodeIdProvider
	{
		public static string b()
		{
			using (System.Security.Cryptography.SHA1 sha = System.Security.Cryptography.SHA1.Create())
			{
				byte[] hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Environment.MachineName));
				return BitConverter.ToString(hash, 0, 8).Replace("-", "");
			}
		}
	}

	/// <summary>
	/// The trial check: there is no trial licence, and a trial status request is refused.
	/// </summary>
	internal static class TrialLicenseValidator
	{
		public static bool IsTrialLicense()
		{
			return false;
		}

		public static string GetLicenseStatus(int product, Type type, string runtimeKey, ref int daysLeft)
		{
			return LicenseKeyValidator.GetLicenseStatus(product, type, runtimeKey, ref daysLeft);
		}

		public static string GetLicenseStatus(int product, Type type, ref int daysLeft)
		{
			return LicenseKeyValidator.GetLicenseStatus(product, type, ref daysLeft);
		}
	}

	/// <summary>
	/// Licence context used while validating at run time: a run-time context with no saved keys.
	/// </summary>
	internal sealed class LicenseContextProvider : LicenseContext
	{
		public override LicenseUsageMode UsageMode
		{
			get { return LicenseUsageMode.Runtime; }
		}

		public override string GetSavedLicenseKey(Type type, System.Reflection.Assembly resourceAssembly)
		{
			return null;
		}
	}
}
