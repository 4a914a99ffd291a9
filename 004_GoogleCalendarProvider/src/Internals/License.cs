using System;

namespace GoogleCalendarProvider {
	/// <summary>
	/// The licence store the provider asks about keys. No licence validator is to be had here, so
	/// it accepts no key: every OEM key is invalid, every runtime-key validation fails, no machine
	/// key or licence is found, and a status check never reports success.
	/// </summary>
	internal static class LicenseKeyStore {
		private static Exception NoLicense() {
			return ErrorFactory.T("LicenseException", "No valid license is installed for this product.");
		}

		public static bool IsValidOemKey(string key) { return false; }
		public static void ValidateRuntimeKey(int version, Type type, string key, ref int days) { throw NoLicense(); }
		public static string GetMachineKey(int version, Type type, ref int days) { throw NoLicense(); }
		/// <summary>A nonzero status: the key is not valid.</summary>
		public static int CheckRuntimeKey(int version, string key) { return 18; }
		public static string GetLicense() { return null; }
		public static string GetSerialNumber(string a, string b, string c) { throw NoLicense(); }
		public static ProviderInfo GetProviderInfo() { throw NoLicense(); }
		public static void o(int version, Type type, ref int status, ref string serial, bool quiet) { status = 6; throw NoLicense(); }
	}

	/// <summary>What the licence store tells about the installed product; none is installed here.</summary>
	internal sealed class ProviderInfo {
		private ProviderInfo() { }
	}

	/// <summary>
	/// The helpers that read and check licence data. That data is hidden: nothing here decodes
	/// it, so each reading helper refuses, and the machine's node id is empty.
	/// </summary>
	internal class LicenseHelper {
		private static Exception Refused() {
			return ErrorFactory.T("LicenseException", "License data cannot be read.");
		}

		public static string GetNodeId() { return ""; }
		public static string M() { return ""; }
		public static string S(byte[] data, int offset, int length) { throw Refused(); }
		public static void p(byte[] data, int a, int b) { throw Refused(); }
		public static byte[] c(string key) { throw Refused(); }
		public static int J(byte[] key, byte[] activationKey, int version) { throw Refused(); }
		public static void J(byte[] data, int offset) { throw Refused(); }
		public static bool J(byte flags) { throw Refused(); }
		public static bool D(byte flags) { throw Refused(); }
		public static bool w(byte flags) { throw Refused(); }
		public static bool U(byte flags) { throw Refused(); }
		public static int f(byte[] data) { throw Refused(); }
		public static int I(byte[] data) { throw Refused(); }
		public static int H(byte[] data, byte[] nodeId, byte[] nodeValue, byte[] productKey) { throw Refused(); }
	}

	/// <summary>Turns licence text into licence data; the data is hidden, so it refuses.</summary>
	internal static class KeyEncoder {
		public static byte[] a(string text) { throw ErrorFactory.T("LicenseException", "License data cannot be read."); }
	}

	/// <summary>Compares two public keys byte by byte.</summary>
	internal static class KeyComparer {
		public static bool S(byte[] a, byte[] b) {
			if (a == null || b == null || a.Length == 0 || a.Length != b.Length) return false;
			for (int i = 0; i < a.Length; i++) if (a[i] != b[i]) return false;
			return true;
		}
	}
}
