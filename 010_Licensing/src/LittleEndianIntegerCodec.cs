/*
 * Encodes and decodes integers of a given byte width in little-endian order, least significant
 * byte first.
 */
namespace Licensing {
  sealed class LittleEndianIntegerCodec : jzk {

    public sealed override bool IsFixedWidth() {
      return true;
    }

    public sealed override jzz ValueKind { get => default(jzz); }

    protected override void WriteInteger(
        long value, int size, byte[] b, int offset) {
      for (int i = 0; i < size; i++) {
        // For 0x0102 with size 2, b[offset] gets 0x02 and b[offset+1] gets 0x01.
        b[i + offset] = (byte)(value & 0xff);
        value >>= 8;
      }
    }

    protected override long ReadInteger(byte[] b, int offset, int size) {
      long value = 0;
      for (int i = 0; i < size; i++) {
        // Walks back from the last byte, so 0x01 and then 0x02 rebuild 0x0102.
        value = (value << 8) | (uint) b[offset + size - 1 - i];
      }
      return value;
    }
  }
}
