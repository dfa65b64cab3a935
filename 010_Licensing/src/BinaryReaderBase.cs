/*
 * Decodes fixed-width integers, floats, doubles and strings from a byte source in little- or
 * big-endian order. Subclasses supply positioning and ReadRaw. Every typed read goes through
 * ReadBuffered to ReadFully to ReadRaw, then builds the value from the bytes it gets back. Reads
 * of up to 128 bytes land in one reused buffer, so an array returned by ReadBuffered is only valid
 * until the next read on the same instance. The static Decode helpers do the same conversions on
 * any array and offset.
 */
using System;
using System.Text;
using System.IO;

namespace Licensing
{
	internal abstract class BinaryReaderBase : DataInputBase
	{
		/// <summary>
		/// Shared space for small reads. Every ReadBuffered call of 128 bytes or fewer overwrites
		/// it, and it is usually longer than the requested count, so callers look only at its first
		/// count bytes.
		/// </summary>
		private byte[] buffer;

		private readonly int bufferSize = 128;

		public abstract void MarkPosition();

		public abstract void ResetToMark();

		public abstract void SetPosition(int position);

		public abstract int Remaining();

		public abstract bool HasRemaining();

		public abstract void Skip(int count);

		public abstract int ReadRaw(byte[] target, int offset, int count);

		protected BinaryReaderBase()
		{
			buffer = new byte[bufferSize];
		}

		/// <summary>
		/// Makes a single ReadRaw call into the start of target and returns its count. It does not
		/// loop, so target is filled only as far as the subclass's ReadRaw fills it in one call.
		/// </summary>
		public int ReadFully(byte[] target, int count)
		{
			int num = ReadRaw(target, 0, count);
			return num;
		}

		public virtual int ReadUnsignedByte()
		{
			byte[] array = ReadBuffered(1);
			int result = 255 & array[0];
			return result;
		}

		public int ReadInt16LE()
		{
			byte[] array = ReadBuffered(2);
			// Byte 1 is the high byte and byte 0 the low byte: bytes 34 12 give 0x1234 = 4660. The
			// masks keep the result unsigned, in 0..65535.
			int result = 65280 & (array[1] << 8) | (255 & array[0]);
			return result;
		}

		public int ReadInt24LE()
		{
			byte[] array = ReadBuffered(3);
			// Same assembly over three bytes, with a result in 0..16777215: bytes 56 34 12 give
			// 0x123456.
			int result = 16711680 & (array[2] << 16) | (65280 & (array[1] << 8)) | (255 & array[0]);
			return result;
		}

		public int ReadInt32LE()
		{
			byte[] array = ReadBuffered(4);
			// The top byte is masked as a long and cast back to int, so a high byte of 0x80 or
			// more gives a negative result: FF FF FF FF becomes -1.
			int result = (int)(4278190080L & (array[3] << 24)) | 0xFF0000 & (array[2] << 16) | 0xFF00 & (array[1] << 8) | (255 & array[0]);
			return result;
		}

		public long ReadInt64LE()
		{
			byte[] array = ReadBuffered(8);
			// The upper four bytes are built as a ulong and the lower four as a uint. The uint
			// widens without sign extension, so ORing the halves never disturbs the high half.
			ulong high = 18374686479671623680uL & ((ulong)array[7] << 56) | 71776119061217280uL & ((ulong)array[6] << 48) | 280375465082880uL & ((ulong)array[5] << 40) | 1095216660480uL & ((ulong)array[4] << 32);
			uint low = 4278190080u & ((uint)array[3] << 24) | (uint)(16711680 & (array[2] << 16)) | (uint)(65280 & (array[1] << 8)) | (uint)(255 & array[0]);
			long result = (long)high | (long)(4294967295uL & low);
			return result;
		}

		public float ReadFloatLE()
		{
			byte[] array = ReadBuffered(4);
			// BitConverter reads in the host's byte order, so these bytes are taken as
			// little-endian on little-endian hosts.
			float result = DecodeSingleLE(array, 0);
			return result;
		}

		public double ReadDoubleLE()
		{
			byte[] array = ReadBuffered(8);
			double result = DecodeDoubleLE(array, 0);
			return result;
		}

		public int ReadInt16BE()
		{
			byte[] array = ReadBuffered(2);
			// Mirror of ReadInt16LE: byte 0 is the high byte, so 12 34 gives 0x1234.
			int result = 65280 & (array[0] << 8) | (255 & array[1]);
			return result;
		}

		public int ReadInt24BE()
		{
			byte[] array = ReadBuffered(3);
			int result = 16711680 & (array[0] << 16) | (65280 & (array[1] << 8)) | (255 & array[2]);
			return result;
		}

		public int ReadInt32BE()
		{
			byte[] array = ReadBuffered(4);
			// As in ReadInt32LE, a first byte of 0x80 or more yields a negative int.
			int result = (int)(4278190080L & (array[0] << 24)) | 0xFF0000 & (array[1] << 16) | 0xFF00 & (array[2] << 8) | (255 & array[3]);
			return result;
		}

		public long ReadInt64BE()
		{
			byte[] array = ReadBuffered(8);
			// Byte 0 supplies bits 56 to 63: 01 02 03 04 05 06 07 08 gives 0x0102030405060708.
			ulong high = 18374686479671623680uL & ((ulong)array[0] << 56) | 71776119061217280uL & ((ulong)array[1] << 48) | 280375465082880uL & ((ulong)array[2] << 40) | 1095216660480uL & ((ulong)array[3] << 32);
			uint low = 4278190080u & ((uint)array[4] << 24) | (uint)(16711680 & (array[5] << 16)) | (uint)(65280 & (array[6] << 8)) | (uint)(255 & array[7]);
			long result = (long)high | (long)(4294967295uL & low);
			return result;
		}

		public float ReadFloatBE()
		{
			byte[] array = ReadBuffered(4);
			float result = DecodeSingleBE(array, 0);
			return result;
		}

		public double ReadDoubleBE()
		{
			byte[] array = ReadBuffered(8);
			double result = DecodeDoubleBE(array, 0);
			return result;
		}

		public byte[] ReadByteArray(int count)
		{
			// Allocates exactly count bytes instead of using the shared buffer, so the result can
			// be kept. ReadBuffered uses this path for counts above 128.
			byte[] array = new byte[count];
			ReadFully(array, count);
			byte[] result = array;
			return result;
		}

		public virtual string ReadString(int count, Encoding encoding)
		{
			// For counts up to 128 the bytes sit in the shared buffer, and DecodeString decodes
			// only the first count of them.
			byte[] bytes = ReadBuffered(count);
			string result = DecodeString(bytes, 0, count, encoding);
			return result;
		}

		public static float DecodeSingleLE(byte[] data, int offset)
		{
			float result = BitConverter.ToSingle(data, offset);
			return result;
		}

		public static float DecodeSingleBE(byte[] data, int offset)
		{
			// Only the value's own four bytes are copied and reversed, so bytes beyond the value
			// in a larger buffer are ignored.
			byte[] value = new byte[4];
			Array.Copy(data, offset, value, 0, 4);
			// Reversing the four-byte copy turns big-endian input into the order BitConverter
			// reads on a little-endian host.
			data = ReverseBytes(value, 0);
			float result = BitConverter.ToSingle(data, 0);
			return result;
		}

		public static double DecodeDoubleLE(byte[] data, int offset)
		{
			double result = BitConverter.ToDouble(data, offset);
			return result;
		}

		public static double DecodeDoubleBE(byte[] data, int offset)
		{
			// Same copy-and-reverse approach as DecodeSingleBE, with eight bytes.
			byte[] value = new byte[8];
			Array.Copy(data, offset, value, 0, 8);
			data = ReverseBytes(value, 0);
			double result = BitConverter.ToDouble(data, 0);
			return result;
		}

		public static string DecodeString(byte[] data, int offset, int count, Encoding encoding)
		{
			string result;
			// A null array gives null instead of an exception.
			if (data == null)
			{
				result = null;
			}
			else
			{
				try
				{
					result = encoding.GetString(data, offset, count);
				}
				catch (Exception inner)
				{
					// Decoding failures surface as IOException, with a message that
					// RemotingMessages builds from the inner exception.
					throw new IOException(RemotingMessages.GetExceptionMessage(inner));
				}
			}
			return result;
		}

		public static byte[] ReverseBytes(byte[] data, int offset)
		{
			// Reverses the whole array: 01 02 03 04 becomes 04 03 02 01. Callers in this class
			// pass a fresh four- or eight-byte copy with offset 0.
			int length = data.Length;
			byte[] array = new byte[length];
			for (int i = 0; i < length; i++)
			{
				array[i] = data[length - i - 1 + offset];
			}
			byte[] result = array;
			return result;
		}

		protected byte[] ReadBuffered(int count)
		{
			byte[] result;
			// The threshold is bufferSize (128). Counts up to it reuse the shared buffer; larger
			// counts get a fresh array from ReadByteArray.
			if (count <= bufferSize)
			{
				ReadFully(buffer, count);
				result = buffer;
			}
			else
			{
				result = ReadByteArray(count);
			}
			return result;
		}
	}
}
