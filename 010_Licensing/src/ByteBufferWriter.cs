/*
 * Collects written bytes in a MemoryOutput and exposes their size, an array of them and a reset.
 * Any exception from a write is turned into an IOException through ThrowWriteError.
 */
using System;

namespace Licensing
{
	internal class ByteBufferWriter : BinaryWriterBase
	{
		private MemoryOutput output;

		public ByteBufferWriter()
		{
			output = new MemoryOutput();
		}

		public override void WriteRaw(byte[] source, int offset, int count)
		{
			try
			{
				output.Write(source, offset, count);
			}
			catch (Exception ex)
			{
				ThrowWriteError(ex);
			}
		}

		public override int GetSize()
		{
			int result = (int)output.Length();
			return result;
		}

		public override byte[] GetBytes()
		{
			byte[] result = output.ToArray();
			return result;
		}

		public override void Clear()
		{
			output.Reset();
		}
	}
}
