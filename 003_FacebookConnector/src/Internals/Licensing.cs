using System;
using System.Security.Cryptography;
using System.Text;

namespace FacebookConnector
{
	/// <summary>
	/// The byte routines under LicenseValidator. The key verification itself is not part of the
	/// build: every check here refuses, so no runtime key, licence file or activation passes.
	/// </summary>
	internal class LicenseHelper
	{
		/// <summary>Bytes of a key text (one byte a character).</summary>
		internal static byte[] M(string text)
		{
			return text == null ? null : Encoding.ASCII.GetBytes(text);
		}

		/// <summary>The text of key bytes up to the first zero byte.</summary>
		internal static string A(byte[] bytes, int offset, int length)
		{
			int end = offset;
			while (end < offset + length && end < bytes.Length && bytes[end] != 0)
			{
				end++;
			}
			return Encoding.ASCII.GetString(bytes, offset, end - offset);
		}

		/// <summary>This machine's node id: the first hex digits of a hash of its name.</summary>
		internal static string A()
		{
			using (SHA1 sha = SHA1.Create())
			{
				byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName ?? ""));
				return BitConverter.ToString(hash, 0, 8).Replace("-", "");
			}
		}

		/// <summary>This machine's node id (as A()).</summary>
		internal static string GetNodeId()
		{
			return A();
		}

		/// <summary>Replaces every byte <paramref name="from"/> of a placeholder key by <paramref name="to"/>.</summary>
		internal static void E(byte[] key, byte from, byte to)
		{
			for (int i = 0; i < key.Length; i++)
			{
				if (key[i] == from)
				{
					key[i] = to;
				}
			}
		}

		/// <summary>Compares a runtime key with the product's: no key matches (18).</summary>
		internal static int j(byte[] runtimeKey, byte[] key, int version)
		{
			return 18;
		}

		/// <summary>Checks licence bytes against the node and activation: never passes (8).</summary>
		internal static int I(byte[] licenseBytes, byte[] nodeId, byte[] activation, byte[] productKey)
		{
			return 8;
		}

		/// <summary>Unpacks licence bytes in place from the given offset: nothing to unpack.</summary>
		internal static void k(byte[] licenseBytes, int offset)
		{
		}

		/// <summary>Whether the licence kind byte names a valid product licence: none is.</summary>
		internal static bool H(byte kind)
		{
			return false;
		}

		/// <summary>Whether the licence kind is machine-independent.</summary>
		internal static bool I(byte kind)
		{
			return false;
		}

		/// <summary>Whether the licence kind is a runtime licence.</summary>
		internal static bool C(byte kind)
		{
			return false;
		}

		/// <summary>Whether the licence kind is a trial.</summary>
		internal static bool d(byte kind)
		{
			return false;
		}

		/// <summary>The result code of licence bytes: not valid (7).</summary>
		internal static int V(byte[] licenseBytes)
		{
			return 7;
		}

		/// <summary>Days left on licence bytes: none.</summary>
		internal static int MB(byte[] licenseBytes)
		{
			return 0;
		}
	}

	/// <summary>Compares public keys byte by byte.</summary>
	internal static class KeyComparer
	{
		internal static bool q(byte[] a, byte[] b)
		{
			if (a == null || b == null || a.Length != b.Length || a.Length == 0)
			{
				return false;
			}
			for (int i = 0; i < a.Length; i++)
			{
				if (a[i] != b[i])
				{
					return false;
				}
			}
			return true;
		}
	}

	/// <summary>Bytes of a licence text.</summary>
	internal static class KeyEncoder
	{
		internal static byte[] H(string text)
		{
			return LicenseHelper.M(text);
		}
	}

	/// <summary>
	/// The licence key store the public classes ask: OEM keys, runtime keys and key checks. No key
	/// is made and none is recognised; ValidateKey goes through LicenseValidator, which throws.
	/// </summary>
	internal static class LicenseKeyStore
	{
		internal static bool IsOemKey(string key)
		{
			return false;
		}

		internal static void ValidateKey(int version, Type licensedType, string runtimeKey, ref int daysLeft)
		{
			LicenseValidator.ValidateLicenseKey(version, licensedType, runtimeKey, ref daysLeft);
		}

		/// <summary>No runtime key can be derived without a licence.</summary>
		internal static string GetRuntimeKey(int version, Type licensedType, ref int outcome)
		{
			outcome = 6;
			return null;
		}

		/// <summary>0 would mean valid; no key is.</summary>
		internal static int CheckKey(int version, string runtimeKey)
		{
			return 18;
		}

		/// <summary>The serial number of the installed licence: none is found (code 6).</summary>
		internal static string P(int productId, string keyPath, ref int code, ref string serial, bool withInfo)
		{
			code = 6;
			serial = null;
			return null;
		}

		internal static string GetLicense()
		{
			return "";
		}

		internal static string GetSerialNumber(string a, string b, string c)
		{
			return "";
		}

		internal static ProviderConfig LoadProviderConfig()
		{
			return new ProviderConfig();
		}
	}

	/// <summary>The node id shown on the about page.</summary>
	internal static class NodeIdentity
	{
		internal static string A()
		{
			return LicenseHelper.A();
		}
	}
}
