/*
 * Serves reads from the byte-array window from position to end set by LoadBuffer or SetBuffer,
 * copying at most what remains. Write does nothing, and IsOpen always returns true.
 */
using System;

namespace Licensing
{
	internal sealed class ByteArrayTransport : ITransport
	{
		private byte[] buffer;

		private int position;

		private int end;

		public ByteArrayTransport()
		{
		}

		public void LoadBuffer(byte[] data)
		{
			SetBuffer(data, 0, data.Length);
		}

		public void SetBuffer(byte[] data, int offset, int length)
		{
			// Keeps a reference to data rather than a copy, so later changes to that array show
			// through in reads.
			buffer = data;
			position = offset;
			end = offset + length;
		}

		public override void Close()
		{
		}

		public override bool IsOpen()
		{
			bool flag = true;
			return flag;
		}

		public override void Open()
		{
		}

		public override int Read(byte[] target, int offset, int length)
		{
			int available = AvailableBytes();
			// Returns the smaller of length and the bytes left. Asking for 10 with 4 left returns
			// 4; with none left it copies nothing and returns 0.
			int count = ((length <= available) ? length : available);
			int result;
			if (count > 0)
			{
				Array.Copy(buffer, position, target, offset, count);
				Consume(count);
			}
			result = count;
			return result;
		}

		public override void Write(byte[] source, int offset, int length)
		{
		}

		public int AvailableBytes()
		{
			int num = end - position;
			return num;
		}

		public void Consume(int count)
		{
			// Advances the read position with no bounds check.
			position += count;
		}

		protected override void Dispose(bool disposing)
		{
			Dispose();
		}
	}
}
