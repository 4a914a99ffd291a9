/*
 * Provides HMAC-SHA256 hashing and AES decryption of base64 text under a space-padded 16-character
 * password; failures surface as plain Exceptions with fixed or prefixed messages.
 */
using System.Security.Cryptography;

using System.Text;



namespace FacebookConnector

{

	partial class CryptoHelper

	{

		public static byte[] ComputeHmacSha256(byte[] data, byte[] key)

		{

			try

			{

				var hash = new HMACSHA256(key);

				return hash.ComputeHash(data);

			}

			catch (System.Exception)

			{

				throw new System.Exception("Hash SHA256 data failed,");

			}

		}

		/// <summary>
		/// Passwords over 16 characters throw; shorter ones get trailing spaces up to 16, e.g.
		/// "secret" plus ten spaces, and the UTF-8 bytes of the result become the ECB/PKCS7 key.
		/// </summary>
		public static byte[] DecryptAes(string passwd, string encrypted)

		{

			if (passwd.Length > 16)

			{

				throw new System.Exception("The password of decrypt should be less than 16 bit.");

			}

			else if (passwd.Length < 16)

			{

				passwd = PadLeft(passwd, ' ', 16);

			}

			try

			{

				var key = Encoding.UTF8.GetBytes(passwd);

				AesCryptoServiceProvider aes = new AesCryptoServiceProvider

				{

					Key = key,

					Mode = CipherMode.ECB,

					Padding = PaddingMode.PKCS7

				};

				var cl = aes.CreateDecryptor();

				var data = System.Convert.FromBase64String(encrypted);

				return cl.TransformFinalBlock(data, 0, data.Length);

			}

			catch (System.Exception ex)

			{

				throw new System.Exception("Unable to decrypt value: " + ex.Message);

			}

		}

		/// <summary>
		/// Appends fillChar at the end until the length reaches size: "ab" padded to 4 gives "ab
		/// "; a string already that long is returned unchanged.
		/// </summary>
		public static string PadLeft(string str, char fillChar, int size)

		{

			string fillStr = str;

			for (int n = str.Length;n < size;n++)

			{

				fillStr += fillChar;

			}

			return fillStr;

		}
	}

}
