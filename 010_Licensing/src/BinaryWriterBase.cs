/*
 * Encodes integers, floats, doubles and strings into bytes in a chosen byte order and hands them
 * to the abstract WriteRaw, which subclasses send to their storage. Integer writers fill the start
 * of one reused scratch array and write only the bytes they need. Float and double writers take
 * BitConverter's host-order bytes and reverse them for the BE variants. Encoding and write
 * failures are turned into IOException.
 */
using System;
using System.Text;
using System.IO;

namespace Licensing
{
	internal abstract class BinaryWriterBase : DataOutputBase
	{
		/// <summary>
		/// Reused by every integer and byte write. Only its first one to eight entries are ever
		/// filled.
		/// </summary>
		private byte[] scratch;

		public abstract void WriteRaw(byte[] source, int offset, int count);

		public abstract int GetSize();

		public abstract byte[] GetBytes();

		public abstract void Clear();

		protected BinaryWriterBase()
		{
			scratch = new byte[255];
		}

		public void WriteByte(int value)
		{
			// Keeps only the low 8 bits: 0x1FF writes FF.
			scratch[0] = (byte)(255 & value);
			WriteRaw(scratch, 0, 1);
		}

		public void WriteInt16BE(int value)
		{
			// The high byte goes to index 0: 0x1234 writes 12 34. Bits above 16 are dropped.
			scratch[1] = (byte)(255 & value);
			scratch[0] = (byte)((255 & (value >> 8)) & 0xFF);
			WriteRaw(scratch, 0, 2);
		}

		public void WriteInt24BE(int value)
		{
			// 0x123456 writes 12 34 56, and the int's top byte is dropped.
			scratch[2] = (byte)(255 & value);
			scratch[1] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[0] = (byte)((255 & (value >> 16)) & 0xFF);
			WriteRaw(scratch, 0, 3);
		}

		public void WriteInt32BE(int value)
		{
			// 0x01020304 writes 01 02 03 04.
			scratch[3] = (byte)(255 & value);
			scratch[2] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[1] = (byte)((255 & (value >> 16)) & 0xFF);
			scratch[0] = (byte)((255 & (value >> 24)) & 0xFF);
			WriteRaw(scratch, 0, 4);
		}

		public void WriteInt64BE(long value)
		{
			// Index 0 receives bits 56 to 63, so 0x0102030405060708 writes 01 through 08 in that
			// order.
			scratch[7] = (byte)((255 & value) & 0xFF);
			scratch[6] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[5] = (byte)((255 & (value >> 16)) & 0xFF);
			scratch[4] = (byte)((255 & (value >> 24)) & 0xFF);
			scratch[3] = (byte)((255 & (value >> 32)) & 0xFF);
			scratch[2] = (byte)((255 & (value >> 40)) & 0xFF);
			scratch[1] = (byte)((255 & (value >> 48)) & 0xFF);
			scratch[0] = (byte)((255 & (value >> 56)) & 0xFF);
			WriteRaw(scratch, 0, 8);
		}

		public void WriteInt16LE(int value)
		{
			// Low byte first: 0x1234 writes 34 12.
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)((255 & (value >> 8)) & 0xFF);
			WriteRaw(scratch, 0, 2);
		}

		public void WriteInt24LE(int value)
		{
			// 0x123456 writes 56 34 12.
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[2] = (byte)((255 & (value >> 16)) & 0xFF);
			WriteRaw(scratch, 0, 3);
		}

		public void WriteInt32LE(int value)
		{
			// 0x01020304 writes 04 03 02 01.
			scratch[0] = (byte)(255 & value);
			scratch[1] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[2] = (byte)((255 & (value >> 16)) & 0xFF);
			scratch[3] = (byte)((255 & (value >> 24)) & 0xFF);
			WriteRaw(scratch, 0, 4);
		}

		public void WriteInt64LE(long value)
		{
			// 0x0102030405060708 writes 08 down to 01.
			scratch[0] = (byte)((255 & value) & 0xFF);
			scratch[1] = (byte)((255 & (value >> 8)) & 0xFF);
			scratch[2] = (byte)((255 & (value >> 16)) & 0xFF);
			scratch[3] = (byte)((255 & (value >> 24)) & 0xFF);
			scratch[4] = (byte)((255 & (value >> 32)) & 0xFF);
			scratch[5] = (byte)((255 & (value >> 40)) & 0xFF);
			scratch[6] = (byte)((255 & (value >> 48)) & 0xFF);
			scratch[7] = (byte)((255 & (value >> 56)) & 0xFF);
			WriteRaw(scratch, 0, 8);
		}

		public void WriteBytes(byte[] data)
		{
			// Writes all of data in one WriteRaw call.
			WriteRaw(data, 0, data.Length);
		}

		public int WriteString(string value, Encoding encoding)
		{
			// Returns the encoded byte count, which can differ from value.Length: "é" takes two
			// bytes in UTF-8.
			byte[] array = EncodeString(value, encoding);
			WriteBytes(array);
			return array.Length;
		}

		public void WriteSingleBE(float value)
		{
			byte[] array = EncodeSingle(value);
			// BitConverter gives host-order bytes, so reversing them gives big-endian output on
			// little-endian hosts.
			array = ReverseBytes(array);
			WriteBytes(array);
		}

		public void WriteSingleLE(float value)
		{
			byte[] bytes = EncodeSingle(value);
			WriteBytes(bytes);
		}

		public void WriteDoubleBE(double value)
		{
			byte[] array = EncodeDouble(value);
			array = ReverseBytes(array);
			WriteBytes(array);
		}

		public void WriteDoubleLE(double value)
		{
			byte[] bytes = EncodeDouble(value);
			WriteBytes(bytes);
		}

		public static byte[] EncodeSingle(float value)
		{
			// BitConverter.GetBytes returns the four IEEE 754 bytes in host order.
			byte[] array = BitConverter.GetBytes(value);
			byte[] result = array;
			return result;
		}

		public static byte[] EncodeDouble(double value)
		{
			byte[] array = BitConverter.GetBytes(value);
			byte[] result = array;
			return result;
		}

		public static byte[] EncodeString(string value, Encoding encoding)
		{
			byte[] result;
			// A null string passes through as null instead of being encoded.
			if (value == null)
			{
				result = null;
			}
			else
			{
				try
				{
					result = encoding.GetBytes(value);
				}
				catch (Exception inner)
				{
					// Encoder failures surface as IOException.
					throw new IOException(RemotingMessages.GetExceptionMessage(inner));
				}
			}
			return result;
		}

		protected void ThrowWriteError(Exception error)
		{
			// This method always throws. When an error is given its message is kept; otherwise a
			// fixed message is used.
			if (error != null)
			{
				string message = (error?.Message);
				throw new IOException(message);
			}
			throw new IOException("Cannot write bytes to the stream.");
		}

		public static byte[] ReverseBytes(byte[] data)
		{
			// Fills the new array from its end: 01 02 03 04 becomes 04 03 02 01. The input array
			// is left unchanged.
			byte[] array = new byte[data.Length];
			int index = data.Length - 1;
			foreach (byte b in data)
			{
				array[index--] = b;
			}
			byte[] result = array;
			return result;
		}
	}
}
