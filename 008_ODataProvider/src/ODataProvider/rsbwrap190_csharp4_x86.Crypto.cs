/*
 * Decrypts a Base64 text with AES into bytes, keyed by a password padded with spaces to 16
 * characters. Decrypt checks the length, pads with PadRight, uses the password's UTF-8 bytes as
 * key in ECB mode with PKCS7 padding, and wraps any failure in one exception.
 */
namespace ODataProvider {
using System;

internal class CryptoHelper2 {
	internal static byte[] Decrypt(string password,string data)
	{
		byte[] key=null;
		System.Security.Cryptography.AesCryptoServiceProvider aes=null;
		System.Security.Cryptography.ICryptoTransform decryptor=null;
		// A password of exactly 16 characters passes; only longer ones are refused.
		if(password.Length>16)
		{
		throw new System.Exception("The password of decrypt should be less than 16 bit.");
		}
		if(password.Length<16)
		{
		password=PadRight(password,' ',16);
		}
		try
		{
		key=System.Text.Encoding.UTF8.GetBytes(password);
		aes=new System.Security.Cryptography.AesCryptoServiceProvider();
		aes.Key=key;
		aes.Mode=System.Security.Cryptography.CipherMode.ECB;
		aes.Padding=System.Security.Cryptography.PaddingMode.PKCS7;
		decryptor=aes.CreateDecryptor();
		byte[] encrypted=System.Convert.FromBase64String(data);
		byte[] decrypted=decryptor.TransformFinalBlock(encrypted,0,encrypted.Length);
		return decrypted;
		}
		catch(System.Exception ex)
		{
		throw new System.Exception("Unable to decrypt value: "+ex.Message);
		}
	}
	internal static string PadRight(string value,char padding,int length)
	{
		string result=value;
		int count=value.Length;
		while(count<length)
		{
		result=result+padding;
		count++;
		}
		return result;
	}
}
}
