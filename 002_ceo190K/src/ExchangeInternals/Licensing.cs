using System;
using System.Security.Cryptography;
using System.Text;

namespace ceo190K {
	/// <summary>
	/// The licence checks' byte helpers. There is no key scheme here: key comparison, licence
	/// decoding and node verification are missing, so every key and every licence is refused
	/// (m, u and N report failure, the flag tests are false, and the decoders leave their data as
	/// it is).
	/// </summary>
	internal class VtW {
		/// <summary>The text of bytes from offset, up to length bytes or the first NUL.</summary>
		internal static string r(byte[] bytes, int offset, int length) {
			int end = offset;
			while (end < offset + length && end < bytes.Length && bytes[end] != 0) {
				end++;
			}
			return Encoding.ASCII.GetString(bytes, offset, end - offset);
		}
		internal static byte[] A(string text) {
			return Encoding.ASCII.GetBytes(text);
		}
		/// <summary>This machine's node id: the first 8 hex digits of a hash of its name.</summary>
		internal static string L() {
			using (SHA1 sha = SHA1.Create()) {
				byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()));
				return BitConverter.ToString(hash, 0, 4).Replace("-", "");
			}
		}
		/// <summary>Key decoding is missing: the key is left as it is.</summary>
		internal static void p(byte[] key, int a, int b) { }
		/// <summary>Licence decoding is missing: the licence is left as it is.</summary>
		internal static void B(byte[] license, int offset) { }
		/// <summary>Key comparison is missing: every key is refused (18, no valid key).</summary>
		internal static int m(byte[] key, byte[] installKey, int version) { return 18; }
		/// <summary>Node verification is missing: every licence is refused (8, not activated).</summary>
		internal static int u(byte[] license, byte[] node, byte[] entry, byte[] key) { return 8; }
		/// <summary>The status of a licence: unreadable (7), as nothing can decode one.</summary>
		internal static int N(byte[] license) { return 7; }
		internal static bool E(byte kind) { return false; }
		internal static bool j(byte kind) { return false; }
		internal static bool G(byte kind) { return false; }
		internal static bool f(byte kind) { return false; }
		/// <summary>The days left on a licence: none.</summary>
		internal static int Z(byte[] license) { return 0; }
	}

	/// <summary>Byte array comparison.</summary>
	internal static class Its {
		internal static bool j(byte[] a, byte[] b) {
			if (a == null || b == null || a.Length != b.Length) {
				return a == b;
			}
			for (int i = 0; i < a.Length; i++) {
				if (a[i] != b[i]) {
					return false;
				}
			}
			return true;
		}
	}

	/// <summary>Text to bytes.</summary>
	internal static class Itm {
		internal static byte[] Q(string text) {
			return Encoding.ASCII.GetBytes(text);
		}
	}

	/// <summary>Message formatting and coded errors.</summary>
	internal static class XI {
		internal static string u(string format, params object[] args) {
			return string.Format(System.Globalization.CultureInfo.InvariantCulture, format, args);
		}
		internal static Exception E(string code, string format, object[] args) {
			return new bA(code, u(format, args));
		}
	}

	/// <summary>
	/// The rest of the licence validator: an OEM key validator is missing, so T refuses every key;
	/// no runtime key is derived (m gives none once the licence is checked) and V reports every
	/// key invalid.
	/// </summary>
	internal sealed partial class bEm {
		internal static bool T(string oemKey) {
			return false;
		}
		internal static string m(int version, Type type, out int status) {
			status = 0;
			VerifyLicense(version, type, ref status, new string[1], new int[1]);
			return null;
		}
		internal static int V(int version, string key) {
			if (key == null) {
				return 18;
			}
			byte[] installKey = new byte[17];
			GetInstallKey(installKey);
			return VtW.m(A(key + "\0"), installKey, version);
		}
		internal static void G(int version, Type type, ref int status, ref string serialNumber, bool flag) {
			string[] serial = new string[1];
			VerifyLicense(version, type, ref status, serial, new int[1]);
			serialNumber = serial[0];
		}
		/// <summary>The licence text for the provider information, or why there is none.</summary>
		internal static string Y() {
			int status = 0;
			try {
				return GetLicenseInfo(13, typeof(System.Data.CData.Exchange.ExchangeConnection), ref status);
			}
			catch (Exception ex) {
				return ex.Message;
			}
		}
		/// <summary>The masked serial number of the installed licence.</summary>
		internal static string D(object a, object b, object c) {
			string[] serial = new string[1];
			int status = 0;
			VerifyLicense(13, typeof(System.Data.CData.Exchange.ExchangeConnection), ref status, serial, new int[1]);
			return serial[0];
		}
	}

	/// <summary>The licence checks when the provider is hosted by the sync application.</summary>
	internal static class bEC {
		internal static bool K() {
			return bEm.IsHostedBySync();
		}
		internal static void E(int version, Type type, string key, out int daysLeft) {
			int[] days = new int[1];
			int status = 0;
			bEm.VerifyLicense(version, type, ref status, new string[1], days);
			daysLeft = days[0];
		}
		internal static string r(int version, Type type, out int status) {
			return bEm.m(version, type, out status);
		}
	}
}
