/*
 * Decrypts a Base64 string with AES using a text key padded with spaces to 16 characters, and
 * returns the raw plaintext bytes. PadToLength does the padding, and any failure surfaces as a
 * plain Exception that carries only the underlying message.
 */
using System;
using System.Text;
using System.Security.Cryptography;
namespace GoogleCalendarProvider
{
	internal class AesDecryption
	{
		public static byte[] Decrypt(String key, String input)
		{
			// Key must be 128 bits (16 bytes)
			if (key.Length > 16)
				throw new Exception("The password of decrypt should be less than 16 bit.");
			if(key.Length < 16){
				// A short key such as "abc" becomes "abc" followed by 13 spaces, so the key text
				// is exactly 16 characters long before UTF-8 encoding.
				key = PadToLength(key, ' ', 16);
			}

			try
			{
	    		byte[] ekey = System.Text.Encoding.UTF8.GetBytes(key);
		    	AesCryptoServiceProvider aes = new AesCryptoServiceProvider();
		        aes.Key = ekey;
		        aes.Mode = CipherMode.ECB;
		        aes.Padding = PaddingMode.PKCS7;

		        ICryptoTransform decryptor = aes.CreateDecryptor();
		        byte[] encryptedBytes = System.Convert.FromBase64String(input);
		        byte[] decryptedBytes =
		            decryptor.TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length);
		        return decryptedBytes;
     		}
  		   catch (Exception x)
  		   {
		     // Every failure in this block, including bad Base64 and padding errors, is rewrapped
		     // here, and only the original message text is kept.
		     throw new Exception("Unable to decrypt value: " + x.Message);
		   }
		}

		public static String PadToLength(String input, Char pad, int target)
		{
			String retVal = input;
			// Appends one pad character per missing position; an input already at or past target
			// is returned unchanged.
			for (int i = input.Length; i < target; i++)
			{
				retVal = retVal+ pad;
			}
			return retVal;
		}
	}
}
