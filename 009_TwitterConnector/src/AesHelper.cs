/*
 * Decrypts a Base64 AES value with a key made from a text password, which is space-padded to 16
 * characters, encoded as UTF-8 and used with ECB mode and PKCS7 padding.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace Twitter.Connector
{
	internal class AesHelper
	{
		public static byte[] Decrypt(string password, string value)
		{
			// This check runs outside the try, so its exception reaches callers unwrapped. Any
			// later failure, bad Base64 included, is rethrown with an "Unable to decrypt value"
			// prefix.
			if (password.Length > 16)
			{
				throw new Exception("The password of decrypt should be less than 16 bit.");
			}
			if (password.Length < 16)
			{
				password = PadString(password, Convert.ToChar(" "), 16);
			}
			try
			{
				byte[] bytes = Encoding.UTF8.GetBytes(password);
				AesCryptoServiceProvider aesCryptoServiceProvider = new AesCryptoServiceProvider();
				aesCryptoServiceProvider.Key = bytes;
				aesCryptoServiceProvider.Mode = CipherMode.ECB;
				aesCryptoServiceProvider.Padding = PaddingMode.PKCS7;
				ICryptoTransform cryptoTransform = aesCryptoServiceProvider.CreateDecryptor();
				byte[] inputBuffer = Convert.FromBase64String(value);
				byte[] array = cryptoTransform.TransformFinalBlock(inputBuffer, 0, inputBuffer.Length);
				byte[] result = array;
				return result;
			}
			catch (Exception ex)
			{
				throw new Exception("Unable to decrypt value: " + ex.Message);
			}
		}

		/// <summary>
		/// Appends c until the length reaches totalLength: "abc" with 16 gains 13 copies of c. A
		/// string already that long comes back unchanged.
		/// </summary>
		public static string PadString(string str, char c, int totalLength)
		{
			string text = str;
			for (int i = str.Length; i < totalLength; i++)
			{
				text += Convert.ToString(c);
			}
			return text;
		}
	}
}
