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
			return new OperationException(code, u(format, args));
		}
	}
}
