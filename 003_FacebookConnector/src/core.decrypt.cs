/*
 * Decrypts a Base64 string with Rijndael in ECB mode with PKCS7 padding and returns the raw bytes.
 * The text key is limited to 16 characters and padded with spaces through PadToLength.
 */
using System;
using System.Security.Cryptography;

using System.Text;

using System.Data;

namespace FacebookConnector
{
     partial class CryptoHelper
    {
        public static byte[] Decrypt(string key, string encryptedValue)
        {
            // Longer keys are refused and shorter ones padded, so an all-ASCII key always yields
            // 16 UTF-8 bytes.
            if (key.Length > 16)
            {
                throw new Exception("The password of decrypt should be less than 16 bit.");
            }
            if (key.Length < 16)
            {
                key = PadToLength(key, ' ', 16);
            }
            try
            {
                var keyBytes = Encoding.UTF8.GetBytes(key);
                RijndaelManaged rm = new RijndaelManaged
                {
                    Key = keyBytes,
                    Mode = CipherMode.ECB,
                    Padding = PaddingMode.PKCS7
                };

                var decryptor = rm.CreateDecryptor();
                var encryptedByte = Convert.FromBase64String(encryptedValue);
                var output = decryptor.TransformFinalBlock(encryptedByte, 0, encryptedByte.Length);
                return output;
            }
            catch(Exception ex)
            {
                // Bad Base64, a wrong key or invalid padding all surface as this one exception
                // type, carrying the inner message.
                throw new Exception("Unable to decrypt value: " + ex.Message);
            }
        }

        public static String PadToLength(string data, char fillChar, int num)
        {
            string strRet = data;
            int i = data.Length;

            // Appends until the length reaches num, so ("abc", ' ', 5) returns "abc  ", and input
            // that is already num or longer comes back unchanged.
            while (i++ < num)
                strRet = string.Concat(strRet, fillChar);

            return strRet;
        }
    }
}
