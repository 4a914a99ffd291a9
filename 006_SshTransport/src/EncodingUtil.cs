/*
 * Converts between strings and bytes using an encoding looked up by name. Null input passes
 * through as null, and any lookup or conversion failure is wrapped in a SerializationException. It
 * also offers a repeating-key XOR.
 */
using System;
using System.Text;

namespace SshTransport
{
	internal class EncodingUtil
	{
		private static NameMap nameMap = null;

		public static byte[] GetEncodedBytes(string text, string encodingName)
		{
			if (text == null)
			{
				return null;
			}
			try
			{
				return Encoding.GetEncoding(encodingName).GetBytes(text);
			}
			catch (Exception ex)
			{
				throw new SerializationException("getBytes", MySqlError.GetExceptionMessage(ex));
			}
		}

		public static string DecodeString(byte[] data, string encodingName)
		{
			if (data == null)
			{
				return null;
			}
			return DecodeString(data, 0, data.Length, encodingName);
		}

		public static string DecodeString(byte[] data, int offset, int count, string encodingName)
		{
			if (data != null)
			{
				try
				{
					return Encoding.GetEncoding(encodingName).GetString(data, offset, count);
				}
				catch (Exception ex)
				{
					throw new SerializationException("getString", MySqlError.GetExceptionMessage(ex));
				}
			}
			return null;
		}

		/// <summary>
		/// The key repeats across the data, so data {01, 02, 03} with key {0F, F0} gives {0E, F2,
		/// 0C}. Null or empty data or key returns an empty array, not null.
		/// </summary>
		public static byte[] XorBytes(byte[] data, byte[] key)
		{
			if (data != null && data.Length > 0 && key != null && key.Length > 0)
			{
				byte[] result = new byte[data.Length];
				int index = 0;
				int length = data.Length;
				while (index < length)
				{
					byte value = (byte)((uint)data[index] ^ (uint)key[index % key.Length]);
					result[index] = value;
					index++;
				}
				return result;
			}
			return new byte[0];
		}
	}
}
