/*
 * Converts between long values and fixed-size byte runs at an offset in an array, in two
 * interchangeable layouts. Each concrete encoder passes its write and read to a paired StringUtil
 * helper. PacketBuffer keeps one instance, so a subclass can change the layout without touching
 * its read and write methods.
 */
namespace Licensing
{
    internal abstract class NumberEncoder
    {
        /// <summary>
        /// size is the byte count of the run; PacketBuffer passes 2, 3, 4 or 8.
        /// </summary>
        public abstract void WriteNumber(long value, byte[] buffer, int offset, int size);
        public abstract long ReadNumber(byte[] buffer, int offset, int size);

        protected NumberEncoder()
        {
        }
    }

    internal sealed class ForwardEncoder : NumberEncoder
    {
        public override void WriteNumber(long value, byte[] buffer, int offset, int size)
        {
            StringUtil.W(value, buffer, offset, size);
        }

        public override long ReadNumber(byte[] buffer, int offset, int size)
        {
            long value = StringUtil.qv(buffer, offset, size);
            return value;
        }
        public ForwardEncoder() {}
    }

    internal sealed class ReversedEncoder : NumberEncoder
    {
        public override void WriteNumber(long value, byte[] buffer, int offset, int size)
        {
            StringUtil.J(value, buffer, offset, size);
        }

        public override long ReadNumber(byte[] buffer, int offset, int size)
        {
            long value = StringUtil.qq(buffer, offset, size);
            return value;
        }
        public ReversedEncoder() {}
    }
}
