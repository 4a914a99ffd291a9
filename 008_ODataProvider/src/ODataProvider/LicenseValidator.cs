using System;
using System.ComponentModel;

namespace ODataProvider
{
	/// <summary>
	/// The licence checks of the provider. The licence validator of the product is not part of the
	/// code here, so this one refuses every key: no OEM key validates, no runtime key is derived
	/// from an installed licence, and every runtime key fails.
	/// </summary>
	internal static class LicenseValidator
	{
		private const string NoLicense = "No valid license was found for the provider (runtime key or installed license).";

		/// <summary>Whether the OEM key validates: never.</summary>
		public static bool h(string oemKey) { return false; }

		/// <summary>Checks the runtime key for the product version; every key fails.</summary>
		public static void q(int version, Type type, string runtimeKey, ref int daysLeft)
		{
			daysLeft = -1;
			throw new LicenseException(type, null, NoLicense);
		}

		/// <summary>The runtime key of the installed licence: there is none (status 18).</summary>
		public static string V(int version, Type type, ref int status)
		{
			status = 18;
			return null;
		}

		/// <summary>The status of a runtime key: 0 would be valid; every key is invalid (18).</summary>
		public static int e(int version, string runtimeKey) { return 18; }

		/// <summary>The licence text for the provider information.</summary>
		public static string GetLicenseInfo() { return NoLicense; }

		/// <summary>The masked serial number of the installed licence: none.</summary>
		public static string GetSerialNumber(object a, object b, object c) { return ""; }

		/// <summary>The licence details the About box shows: none.</summary>
		public static string GetSerialInfo(int mode, object owner, ref int retry, ref string details, bool interactive)
		{
			details = NoLicense;
			return NoLicense;
		}
	}

	/// <summary>
	/// The second licence check (a verified licence file). None is verified here, so the callers
	/// take the first check, which refuses every key.
	/// </summary>
	internal static class LicenseValidator2
	{
		/// <summary>Whether a licence file was verified: never.</summary>
		public static bool IsLicenseVerified() { return false; }

		/// <summary>Checks the runtime key against the verified licence; every key fails.</summary>
		public static void VerifyLicenseString(int version, Type type, string runtimeKey, ref int daysLeft)
		{
			daysLeft = -1;
			throw new LicenseException(type, null, "No verified license file was found for the provider.");
		}

		/// <summary>The runtime key of the verified licence: none.</summary>
		public static string GetLicenseMessage(int version, Type type, ref int status)
		{
			status = 18;
			return null;
		}
	}
}

namespace ODataProvider
{
	/// <summary>The licence details of this machine.</summary>
	internal static class LicenseBase
	{
		/// <summary>An id of this machine: a hash of its name, as eight hexadecimal digits.</summary>
		public static string GetNodeId()
		{
			byte[] hash;
			using (System.Security.Cryptography.SHA1 sha = System.Security.Cryptography.SHA1.Create())
			{
				hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(System.Environment.MachineName));
			}
			return System.BitConverter.ToString(hash, 0, 4).Replace("-", "");
		}
	}
}
