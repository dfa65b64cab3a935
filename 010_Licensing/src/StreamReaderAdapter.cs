/*
 * Implements the BinaryReaderBase mark, reset, position, remaining-count and read operations by
 * forwarding each to a Cjs source.
 */
namespace Licensing
{
	internal class StreamReaderAdapter : BinaryReaderBase
	{
		private Cjs source;

		public override void MarkPosition()
		{
			source.a();
		}

		public override void ResetToMark()
		{
			source.N();
		}

		public override void SetPosition(int position)
		{
			source.B(position);
		}

		public override int Remaining()
		{
			int remaining = source.i();
			return remaining;
		}

		public override bool HasRemaining()
		{
			bool hasRemaining = source.i() > 0;
			return hasRemaining;
		}

		public override void Skip(int count)
		{
			// Skip reads into a throwaway array of count bytes and keeps nothing; a negative count
			// throws when the array is allocated.
			byte[] buffer = new byte[count];
			source.e(buffer, count);
		}

		public override int ReadRaw(byte[] buffer, int offset, int count)
		{
			int read = source.P(buffer, offset, count);
			return read;
		}
	}
}
