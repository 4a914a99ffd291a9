using System;

namespace GoogleSheets {
	/// <summary>
	/// The runtime licence checks the connection asks (product 14). No licence validator is to be
	/// had here, so it accepts no key: no OEM key is valid, every runtime-key validation fails, no
	/// installed licence can be read and a status check never reports success.
	/// </summary>
	internal static class RuntimeLicenseChecker {
		private static Exception NoLicense() {
			return new ApiException("LicenseException", "No valid license is installed for this product.");
		}

		public static bool IsCDataKey(string key) { return false; }
		public static void Validate(int product, Type type, string key, ref int daysLeft) { throw NoLicense(); }
		/// <summary>A nonzero status: the key is not valid.</summary>
		public static int Validate(int product, string key) { return 18; }
		public static string Read(int product, Type type, ref int status) { throw NoLicense(); }
		/// <summary>The installed licence text: none.</summary>
		public static string s() { return null; }
		/// <summary>The serial number of the installed licence: none can be read.</summary>
		public static string q(bool[] a, bool[] b, int[] c) { throw NoLicense(); }
		/// <summary>The settings an installed licence grants: none can be read.</summary>
		public static ConnectionSettings n() { throw NoLicense(); }
	}

	/// <summary>The trial licence check: no trial checker is to be had here.</summary>
	internal static class TrialLicenseChecker {
		public static bool Available() { return false; }
		public static void Validate(int product, Type type, string key, ref int daysLeft) { throw new ApiException("LicenseException", "No valid license is installed for this product."); }
	}

	/// <summary>The settings an installed licence grants (see RuntimeLicenseChecker.n).</summary>
	internal sealed class ConnectionSettings {
		private ConnectionSettings() { }
	}

	/// <summary>The machine's node id, which licences are bound to; it is licence data, so it is empty here.</summary>
	internal static class NodeIdProvider {
		public static string d() { return ""; }
	}
}
