/*
 * Turns a sign plus an array of 32-bit words into decimal text. When bits is null the whole value
 * sits in sign. Otherwise the words, least significant first, are regrouped into base-10^9 chunks
 * by repeated multiply-and-carry. The chunks are then written out nine digits each, the most
 * significant one without leading zeros, with a '-' in front for a negative sign.
 */
using System;
using System.Globalization;

namespace SshTransport
{
	internal class ArbitraryInteger
	{
		private int sign;

		private uint[] bits;

		public override string ToString()
		{
			return FormatDecimal(this);
		}

		/// <summary>
		/// Drops at most one zero word from the top, so {7, 0} counts as length 1.
		/// </summary>
		internal static int GetSignificantLength(uint[] words)
		{
			int length = words.Length;
			uint top = words[length - 1];
			int result;
			if (top == 0)
			{
				result = length - 1;
			}
			else
			{
				result = length;
			}
			return result;
		}

		private string FormatDecimal(ArbitraryInteger value)
		{
			if (value.bits == null)
			{
				return value.sign.ToString("D", NumberFormatInfo.CurrentInfo);
			}
			int length = GetSignificantLength(value.bits);
			int capacity;
			try
			{
				// Each 32-bit word needs a little more than one nine-digit chunk, hence about 10/9
				// chunks per word plus two spare.
				capacity = checked(length * 10 / 9 + 2);
			}
			catch (OverflowException ex)
			{
				throw new FormatException("Format_TooLarge", ex);
			}
			uint[] parts = new uint[capacity];
			int used = 0;
			// Words are fed from the top down, and each step multiplies the chunks so far by 2^32
			// and adds the word. For bits {5, 1}, word 1 gives parts {1}. Word 5 then gives
			// 4294967301, which is split into parts {294967301, 4} and printed as "4294967301".
			for (int index = length - 1; index >= 0; index--)
			{
				uint carry = value.bits[index];
				for (int i = 0; i < used; i++)
				{
					ulong combined = CombineToUInt64(parts[i], carry);
					parts[i] = (uint)(combined % 1000000000uL);
					carry = (uint)(combined / 1000000000uL);
				}
				if (carry != 0)
				{
					parts[used++] = carry % 1000000000u;
					carry /= 1000000000u;
					if (carry != 0)
					{
						parts[used++] = carry;
					}
				}
			}
			int textLength;
			char[] chars;
			try
			{
				textLength = checked(used * 9);
				if (value.sign < 0)
				{
					textLength = checked(textLength + 1);
				}
				chars = new char[checked(textLength + 1)];
			}
			catch (OverflowException ex2)
			{
				throw new FormatException("Format_TooLarge", ex2);
			}
			int position = textLength;
			for (int j = 0; j < used - 1; j++)
			{
				uint part = parts[j];
				for (int k = 0; k < 9; k++)
				{
					chars[--position] = (char)(48u + part % 10u);
					part /= 10u;
				}
			}
			for (uint last = parts[used - 1]; last != 0; last /= 10u)
			{
				chars[--position] = (char)(48u + last % 10u);
			}
			if (value.sign < 0)
			{
				chars[--position] = '-';
			}
			return new string(chars, position, textLength - position);
		}

		public static ulong CombineToUInt64(uint high, uint low)
		{
			return ((ulong)high << 32) | low;
		}
	}
}
