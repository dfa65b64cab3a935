/*
 * Variant of PacketBuffer that swaps in ReversedEncoder for every multi-byte integer; buffer
 * handling, framing and cursor rules are inherited unchanged.
 */
namespace Licensing
{
    internal sealed class ReversedPacketBuffer : PacketBuffer
    {
        internal ReversedPacketBuffer() { }
        internal ReversedPacketBuffer(byte[] data, int offset, int count) : base(data, offset, count){ }
        internal ReversedPacketBuffer(byte[] data) : this(data, 0, data.Length){ }
        protected internal override NumberEncoder CreateEncoder()
        {
            NumberEncoder encoder = new ReversedEncoder();
            return encoder;
        }
    }
}
