/*
 * Reads from an in-memory byte array by keeping an index to the last consumed byte and overriding
 * positioning, marking and ReadRaw around it. A null source behaves as an empty array.
 */
namespace Licensing
{
	internal class ByteArrayReader : BinaryReaderBase
	{
		private static byte[] EmptyData = new byte[0];

		private byte[] data;

		private int position;

		private int length;

		private int mark;

		public ByteArrayReader(byte[] source)
		{
			// int.MinValue means that no mark is set.
			mark = int.MinValue;
			// position holds the index of the last byte consumed, so -1 means nothing has been
			// read yet and the next byte is at position + 1.
			position = -1;
			if (source != null)
			{
				data = source;
				length = source.Length;
			}
			else
			{
				data = EmptyData;
				length = 0;
			}
		}

		public override void MarkPosition()
		{
			mark = position;
		}

		public override void ResetToMark()
		{
			if (mark != int.MinValue)
			{
				position = mark;
			}
			// The mark is cleared after every reset, so a second ResetToMark without a new
			// MarkPosition leaves the position alone.
			mark = int.MinValue;
		}

		public override void SetPosition(int newPosition)
		{
			// Stored one lower so that the next read starts at newPosition.
			position = newPosition - 1;
		}

		public override int Remaining()
		{
			// With length 10 after reading 3 bytes, position is 2 and the result is 10 - 3 = 7.
			int result = length - (position + 1);
			return result;
		}

		public override bool HasRemaining()
		{
			bool result = position + 1 < length;
			return result;
		}

		public override void Skip(int count)
		{
			position += count;
		}

		public override int ReadUnsignedByte()
		{
			// Advances before reading, so the first call reads data[0].
			int result = 255 & data[position = position + 1];
			return result;
		}

		public override int ReadRaw(byte[] target, int offset, int count)
		{
			// Copies from position + 1 and returns count as given; the remaining length is not
			// checked here.
			ArrayCopier.Copy(data, position + 1, target, offset, count);
			position += count;
			int result = count;
			return result;
		}
	}
}
