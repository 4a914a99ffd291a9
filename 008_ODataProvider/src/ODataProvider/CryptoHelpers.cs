/*
 * Stateless helpers shared by the hash and RSA processors. They feed or finish HashAlgorithm
 * blocks and pass the digest into a ByteBuffer, and map a numeric hash id to an algorithm name.
 * They also move digests between raw bytes and a text form through ByteUtils, check characters,
 * and wrap CryptographicException in DirectoryException.
 */
using System.Security.Cryptography;

namespace ODataProvider
{
	internal sealed class CryptoHelpers
	{

		public static void SetIntegerBuffer(ByteBuffer num, int value)
		{
			num.a(CryptoFactory.ToBigEndianBytes(value));
		}

		/// <summary>
		/// When flag is false the block goes through TransformBlock and nothing is written to ktD.
		/// Only a flag-true call stores the digest, so every run must end with one such call, as
		/// RsaProcessor.ComputeInputHash does with an empty block.
		/// </summary>
		public static void HashBlock(HashAlgorithm md, byte[] amt, int len, bool flag, ByteBuffer ktD)
		{
			try
			{
				var flag2 = flag;
				if (flag2)
				{
					md.TransformFinalBlock(amt, 0, len);
					ktD.X(CryptoFactory.GetHash(md), CryptoFactory.GetHashLength(md));
				}
				else
				{
					// amt is passed as its own output buffer at the same offset, so TransformBlock
					// leaves the array as it was.
					md.TransformBlock(amt, 0, len, amt, 0);
				}
			}
			catch (CryptographicException innerException)
			{
				throw new DirectoryException(innerException);
			}

		}

		public static bool FileExists(string fileName)
		{
			return new FileProbe(fileName).Y();
		}

		/// <summary>
		/// Ids 0–4 match HashProcessor.CreateAlgorithm, but 5, 6 and 8 name different algorithms
		/// there, so the two tables cannot be used interchangeably.
		/// </summary>
		public static string GetHashName(int type)
		{
			string result;
			switch (type)
			{
			case 0:
				result = "SHA1";
				break;
			case 1:
				result = "SHA224";
				break;
			case 2:
				result = "SHA256";
				break;
			case 3:
				result = "SHA384";
				break;
			case 4:
				result = "SHA512";
				break;
			case 5:
				result = "RIPEMD160";
				break;
			case 6:
				result = "MD2";
				break;
			case 7:
				result = "MD5";
				break;
			case 8:
				result = "MD5SHA1";
				break;
			// Any id outside 0–8 ends up here.
			default:
				result = "";
				break;
			}
			return result;
		}

		public static void EncodeIntoBuffer(byte[] amt, int len, ByteBuffer ktD)
		{
			ktD.K(ByteUtils.ToAsciiText(ByteUtils.Encode(8, amt, 0, len, true)));
		}

		/// <summary>
		/// Only ASCII letters and digits pass; accented letters and non-ASCII digits return false.
		/// </summary>
		public static bool IsAlphanumeric(char c)
		{
			bool result;
			var flag = c >= 'a' && c <= 'z';
			if (flag)
			{
				result = true;
			}
			else
			{
				flag = c >= 'A' && c <= 'Z';
				if (flag)
				{
					result = true;
				}
				else
				{
					flag = c >= '0' && c <= '9';
					if (flag)
					{
						result = true;
					}
					else
					{
						result = false;
					}
				}
			}
			return result;
		}

		public static void SetDecodedBytes(string str, ByteBuffer ktD)
		{
			// Odd-length text returns at once without writing to ktD, so the caller's buffer keeps
			// whatever it held.
			var flag = str.Length % 2 == 0;
			if (!flag)
			{
				return;
			}
			ktD.a(ByteUtils.Decode(8, ByteUtils.ToBytes(str)));
		}

		/// <summary>
		/// Accepts only even-length strings made of 0-9, a-f and A-F. "AB12" gives true, "ABC"
		/// fails on length, and an empty string gives true because the loop never runs.
		/// </summary>
		public static bool IsHexString(string str)
		{
			bool result;
			var flag = str.Length % 2 == 0;
			if (!flag)
			{
				result = false;
				return result;
			}
			var length = str.Length;
			int i = 0;
			while (i < length)
			{
				var c = str[i];
				bool flag2;
				var flag3 = c >= 'a';
				if (flag3)
				{
					flag2 = (c <= 'f');
				}
				else
				{
					flag3 = c >= 'A';
					flag2 = (flag3 && (c <= 'F'));
				}
				bool flag4;
				if (flag2)
				{
					flag4 = true;
				}
				else
				{
					var flag5 = c >= '0';
					flag4 = (flag5 && (c <= '9'));
				}
				flag = flag4;
				if (!flag)
				{
					result = false;
					return result;
				}
				i++;
			}
			result = true;
			return result;
		}

		public static AsymmetricAlgorithm CreateAsymmetric(string alg)
		{
			try
			{
				return CryptoFactory.CreateAsymmetric(alg);
			}
			catch (CryptographicException ex)
			{
				throw new DirectoryException(101, ex.Message);
			}

		}

		public static void EncodeBytes(byte[] amt, int len, int offset, ByteBuffer ktD)
		{
			// len is passed before offset here, in the order EncodeUpperCase takes them.
			ktD.a(ByteUtils.EncodeUpperCase(8, amt, len, offset));
		}

		public static long GetFileLength(string fileName)
		{
			var fileProbe = new FileProbe(fileName);
			return fileProbe.q();
		}
	}
}
