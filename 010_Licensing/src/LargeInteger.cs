/*
 * Turns a signed big integer, kept as a sign plus 32-bit words with the highest index most
 * significant, into decimal text. The words are regrouped into base-10^9 digits, and nine
 * characters are written per digit.
 */
using System;
using System.Globalization;

namespace Licensing
{
	internal class LargeInteger
	{
		private int sign;

		private uint[] bits;

		public override string ToString()
		{
			string text = FormatDecimal(this);
			return text;
		}

		/// <summary>
		/// Drops at most one zero word at the top; an empty array throws when index -1 is read.
		/// </summary>
		internal static int GetTrimmedLength(uint[] values)
		{
			int length = values.Length;
			int result;
			bool lastIsZero = values[length - 1] == 0u;
			if (!lastIsZero)
			{
				result = length;
			}
			else
			{
				result = length - 1;
			}
			return result;
		}

		private string FormatDecimal(LargeInteger value)
		{
			string result;
			// With no word array the whole value sits in sign and is formatted as an ordinary int.
			if (value.bits == null)
			{
				result = value.sign.ToString("D", NumberFormatInfo.CurrentInfo);
			}
			else
			{
				int length = GetTrimmedLength(value.bits);
				int capacity;
				try
				{
					// 32 bits fill less than 10/9 of a nine-digit group, so this bounds the number
					// of base-10^9 digits, with 2 extra.
					capacity = checked(length * 10 / 9 + 2);
				}
				catch (OverflowException ex)
				{
					throw new FormatException("Format_TooLarge", ex);
				}
				uint[] digits = new uint[capacity];
				int count = 0;
				// Horner step: each word multiplies the digits so far by 2^32 and adds itself. For
				// words {0, 1} the top word gives digits {1}. The low word makes 1 * 2^32 + 0 =
				// 4294967296, leaving 294967296 with carry 4, so digits become {294967296, 4}.
				for (int index = length - 1; index >= 0; index--)
				{
					uint carry = value.bits[index];
					for (int position = 0; position < count; position++)
					{
						ulong combined = Combine(digits[position], carry);
						digits[position] = (uint)(combined % 1000000000ul);
						carry = (uint)(combined / 1000000000ul);
					}
					if (carry != 0u)
					{
						digits[count++] = carry % 1000000000u;
						carry /= 1000000000u;
						if (carry != 0u)
						{
							digits[count++] = carry;
						}
					}
				}
				int charCount;
				char[] chars;
				try
				{
					charCount = checked(count * 9);
					if (value.sign < 0)
					{
						charCount = checked(charCount + 1);
					}
					chars = new char[checked(charCount + 1)];
				}
				catch (OverflowException ex)
				{
					throw new FormatException("Format_TooLarge", ex);
				}
				int start = charCount;
				// Lower groups always take nine characters with leading zeros, and only the top
				// group is unpadded, so {294967296, 4} prints 4294967296.
				for (int position = 0; position < count - 1; position++)
				{
					uint digit = digits[position];
					for (int step = 0; step < 9; step++)
					{
						chars[--start] = (char)(48u + digit % 10u);
						digit /= 10u;
					}
				}
				uint last = digits[count - 1];
				while (last != 0u)
				{
					chars[--start] = (char)(48u + last % 10u);
					last /= 10u;
				}
				if (value.sign < 0)
				{
					chars[--start] = '-';
				}
				result = new string(chars, start, charCount - start);
			}
			return result;
		}

		public static ulong Combine(uint high, uint low)
		{
			// Puts high in the upper 32 bits and low in the lower ones, giving high * 2^32 + low.
			ulong result = (ulong)high << 32 | (ulong)low;
			return result;
		}
	}
}
