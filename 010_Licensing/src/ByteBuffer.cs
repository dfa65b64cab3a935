using System;
namespace Licensing
{
	/*
	<summary>A growable binary array that includes write methods for bytes, strings and numbers,
	    and search helpers for byte sequences</summary>
	*/
	internal sealed class ByteBuffer
	{
		private bool collectOnGrow = false;
		internal ByteBuffer()
		{
			buffer = new byte[256];
			initialCapacity = -1;
		}

		internal ByteBuffer(byte[] bytes) : this(bytes, 0, bytes.Length)
		{
		}

		internal ByteBuffer(byte[] bytes, int start, int count)
		{
			buffer = new byte[256];
			initialCapacity = -1;
			Assign(bytes, start, count);
		}
		internal ByteBuffer SetEncoding(string encodingName)
		{
			encoding = encodingName;
			return this;
		}

		internal void Reset()
		{
			length = 0;

			// A buffer still at its original size is swapped for a fresh 256-byte array, as is any
			// buffer when initialCapacity is -1, which both constructors set; otherwise the
			// remembered capacity is restored.
			if(initialCapacity==-1||buffer.Length==initialCapacity)
			{
				buffer = new byte[256];
			}
			else
			{
				buffer = new byte[initialCapacity];
			}
		}
		/// <summary>
		/// Only the logical length drops; the array and its old bytes stay, so GetBuffer still
		/// exposes them.
		/// </summary>
		internal void Clear()
		{
			length = 0;
		}

		/*	internal method Assign() -- replaces the contents of this byte buffer
		byte[] bytes; the bytes to write to the internal buffer
		int start; the index of the first byte to write
		int count; the number of bytes to write */
		internal ByteBuffer Assign(byte[] bytes, int start, int count)
		{
			// Strictly greater, so a count equal to the capacity takes the second branch and the
			// buffer is replaced rather than filled in place.
			if(buffer.Length>count)
			{
				ArrayUtilities.CopyBytes(bytes, start, buffer, 0, count);
			}
			else
			{
				buffer = StringUtil.q(bytes, start, count);
			}
			length = count;
			return this;
		}
	//	internal ByteBuffer SetBytesCount(byte[] bytes, int count) -- writes bytes, to the beginning of local buffer
		internal ByteBuffer SetBytesCount(byte[] bytes, int count)
		{
			return Assign(bytes, 0, count);
		}

	//	internal ByteBuffer SetBytes(byte[] bytes) -- writes bytes, to the beginning of local buffer
		internal ByteBuffer SetBytes(byte[] bytes)
		{
			return SetBytesCount(bytes, bytes.Length);
		}
		internal ByteBuffer SetText(string text)
		{
			return SetBytes(StringUtil.qf(text, encoding));
		}

		/*	internal method PutBytes() -- replaces an empty buffer or appends to a filled one
		byte[] bytes; the bytes to write */
		internal ByteBuffer PutBytes(byte[] bytes)
		{
			return length==0?SetBytes(bytes):Append(bytes);
		}
		internal ByteBuffer PutRange(byte[] bytes, int start, int end)
		{
			// The third argument is an end index on both paths; Assign receives it as a count of
			// end - start.
			return length==0?Assign(bytes, start, end - start):AppendRange(bytes, start, end);
		}
		internal ByteBuffer AppendText(string text)
		{
			return Append(StringUtil.qf(text, encoding));
		}

	//	internal ByteBuffer Append(byte[] bytes) -- appends bytes to the end of the buffer
		internal ByteBuffer Append(byte[] bytes)
		{
			return AppendRange(bytes, 0, bytes.Length);
		}

		internal ByteBuffer AppendRange(byte[] bytes, int start, int end)
		{
			if(null!=bytes)
			{
				// The range is half-open: start=2, end=5 copies 3 bytes at indexes 2, 3 and 4.
				int count = end - start;// this is the number of bytes to copy
				EnsureCapacity(count);
				ArrayUtilities.CopyBytes(bytes, start, buffer, length, count);
				length += count;
			}
			return this;
		}
		internal ByteBuffer AppendInt(int value)
		{
			return Append(StringUtil.p(value));
		}
	//	internal ByteBuffer AppendByte(byte value) -- appends value to the end of the buffer
		internal ByteBuffer AppendByte(byte value)
		{
			EnsureCapacity(1);//1 means there's room for one more byte
			buffer[length ++] = value;
			return this;
		}
		internal ByteBuffer RemoveRange(int start, int end)
		{
			// Ranges that are empty, reversed or beyond the written length are ignored without an
			// error.
			if(0 <= start &&start < end &&end<=length)
			{
				// Shifts the tail left over the removed range; with length 10, start 2 and end 5,
				// the 5 bytes from index 5 move to index 2 and length becomes 7.
				ArrayUtilities.CopyBytes(buffer, end, buffer, start, length - end);
				length -= end - start;
			}
			return this;
		}
		private void EnsureCapacity(int extra)
		{
			int required = length + extra;
			if(buffer.Length<required)
			{
				// Grows to the required size plus a quarter: length 200 and extra 100 give 300 +
				// 75 = 375 bytes.
				byte[] grown = new byte[required + required/4];// new plus 25 percent
				// Only the written bytes are carried over; anything past length in the old array
				// is dropped.
				ArrayUtilities.CopyBytes(buffer, 0, grown, 0, length);
				buffer = grown;
				if(collectOnGrow)
				{
					System.GC.Collect();
				}
			}

		}

		internal static bool StartsWith(byte[] bytes, byte[] prefix) // bool StartsWith()
		{
			if(bytes.Length<prefix.Length)
			{
				return false;
			}
			for(int i = 0;i < prefix.Length;i ++)
			{
				if(bytes[i] != prefix[i])
				{
					return false;
				}
			}
			return true;
		}
		internal static bool EndsWith(byte[] bytes, byte[] suffix)
		{
			if(bytes.Length<suffix.Length)
			{
				return false;
			}
			// Counts from 1 so that bytes.Length - i addresses the last byte first.
			for(int i = 1;i <= suffix.Length;i ++)
			{
				if(bytes[bytes.Length-i] != suffix[suffix.Length-i])
				{
					return false;
				}
			}
			return true;
		}
		internal static int IndexOfRange(byte[] bytesToSearch, byte[] bytesToFind, int start, int end)
		{
			// With end 10 and a 3-byte pattern, lastStart is 8, so positions up to 7 are tried and
			// a match never reads past index 9.
			int lastStart = end - bytesToFind.Length + 1;// one past the last position where a match can begin
			// An empty pattern returns -1 rather than matching at start.
			if(bytesToFind.Length == 0 || lastStart<0)
			{
				return -1; // not found
			}
		// prepare the byte for speed:
			byte first = bytesToFind[0];
			for(int line = start;line < lastStart;line ++)
			{
				if(bytesToSearch[line] == first)
				{
					int i;
					for(i = 1;i < bytesToFind.Length;i ++)
					{
						if(bytesToSearch[line + i] != bytesToFind[i])
						{
							break;
						}
					}
					if(bytesToFind.Length == i)
					{
						return line; // found
					}
				}
			}
			return -1; // not found
		}
		internal static int IndexOfBytes(byte[] bytesToSearch, byte[] bytesToFind)
		{
			return IndexOfRange(bytesToSearch, bytesToFind, 0, bytesToSearch.Length);
		}
		/// <summary>
		/// The search is limited to the written length, not the whole underlying array.
		/// </summary>
		internal int IndexOfFrom(byte[] bytes, int start)
		{
			return IndexOfRange(buffer, bytes, start, length);
		}
		internal int Find(byte[] bytes)
		{
			return IndexOfRange(buffer, bytes, 0, length);
		}
		internal static int LastIndexOfRange(byte[] bytesToSearch, byte[] bytesToFind, int end, int stop)
		{
			// Here end is the last index of the searched region, not one past it: with end 9 and a
			// 3-byte pattern the scan begins at 7.
			end -= (bytesToFind.Length - 1);	// the last position where a match can begin
			if(end<0)
			{
				return -1;
			}
		// prepare the byte for speed:
			byte first = bytesToFind[0];
			// The stop index is exclusive; LastIndexOfBytes passes -1 so index 0 is still tried.
			for(int line = end;line>stop;line--)
			{
				if(bytesToSearch[line] == first)
				{
					int i;
					for(i = 1;i<bytesToFind.Length;i++)
					{
						if(bytesToSearch[line + i] != bytesToFind[i])
						{
							break;
						}
					}
					if(bytesToFind.Length == i) // end is reached
					{
						return line; // found
					}
				}
			}
			return -1;
		}
		internal static int LastIndexOfBytes(byte[] bytesToSearch, byte[] bytesToFind)
		{
			return LastIndexOfRange(bytesToSearch, bytesToFind, bytesToSearch.Length - 1, -1);
		}
		/// <summary>
		/// The index is checked only against the array bounds, so bytes past the written length can
		/// be read.
		/// </summary>
		internal byte ByteAt(int index)
		{
			return buffer[index];
		}
		internal byte[] ToArray()
		{
			byte[] bytes = new byte[length];
			ArrayUtilities.CopyBytes(buffer, 0, bytes, 0, length);
			return bytes;
		}
		internal byte[] Slice(int start, int end)// returns a copy
		{
			byte[] result = new byte[end - start];
			ArrayUtilities.CopyBytes(buffer, start, result, 0, end - start);
			return result;
		}
		internal byte[] SliceFrom(int start)// "start" is the index
		{
			return Slice(start, length);
		}
	//	internal int GetLength() -- the number of bytes written
		internal int GetLength()
		{
			return length;
		}
	//	internal byte[] GetBuffer() -- the entire underlying buffer
		internal byte[] GetBuffer()
		{
			return buffer;
		}

		internal static bool ContentEquals(byte[] first, byte[] second)
		{
			if(null==first||null==second||first.Length!=second.Length)
			{
				return false;
			}
			for(int i = 0;i<first.Length;i++)
			{
				if(first[i] != second[i])
				{
					return false;
				}
			}
			return true;
		}
		internal static bool MatchesAt(byte[] bytes, int offset, byte[] other, int otherOffset, int count)
		{
			if(null==bytes||null==other)
			{
				return false;
			}
			if(offset<0)
			{
				offset = 0;
			}
			if(otherOffset<0)
			{
				otherOffset = 0;
			}
			// Negative offsets are clamped to 0 first; a count past either array's end returns
			// false instead of throwing.
			if(bytes.Length-offset<count||other.Length-otherOffset<count)
			{
				return false;
			}
			for(int i = 0;i<count;i++)
			{
				if(bytes[offset+i] != other[otherOffset+i])
				{
					return false;
				}
			}
			return true;
		}
		public string ToText()
		{
			return StringUtil.a(buffer, 0, length);
		}
		public string ToEncodedText()
		{
			return StringUtil.Y(buffer, 0, length, encoding);
		}
		private byte[] buffer;
		private int length;
		private int initialCapacity;
		private string encoding = StringUtil.r().WebName;//the default encoding web name
	}
}
