using System;

namespace Licensing {
  /// <summary>
  /// Growable byte buffer
  /// </summary>
  internal sealed class ByteBuffer2 {
    protected byte[] buffer;
    private int length = 0;
    protected int Length {
      get {
        int a = length;
        return a;
      }
      private set {
        length = value;
      }
    }

    /// <summary>
    /// Sets the initial size of the buffer to 32 bytes
    /// </summary>
    public ByteBuffer2()
      : this(32) {
    }

    /// <summary>
    /// Constructor
    /// </summary>
    public ByteBuffer2(int size) {
      if (size > 0) {
        buffer = new byte[size];
      } else {
        throw new ArgumentException();
      }
    }

    /// <summary>
    /// Pushes an array of bytes to the buffer. Buffer grows if necessary.
    /// </summary>
    public void Append(byte[] data, int offset, int count) {
      if (offset < 0 || offset > data.Length || count < 0 || offset + count > data.Length || offset + count < 0) {
        throw new IndexOutOfRangeException();
      }

      if (count == 0) {
        return;
      }

      int newLength = Length + count;
      if (newLength > buffer.Length) {
        byte[] grown = new byte[Math.Max(buffer.Length << 1, newLength)];
        Array.Copy(buffer, 0, grown, 0, Length);
        buffer = grown;
      }

      Array.Copy(data, offset, buffer, Length, count);
      Length = newLength;
    }

    /// <summary>
    /// Resets the index to 0, making the buffer ready to be used again.
    /// </summary>
    public void Reset() {
      Length = 0;
    }

    /// <summary>
    /// Returns a copy of the buffered bytes
    /// </summary>
    /// <returns></returns>
    public byte[] ToArray() {
      byte[] a = new byte[Length];
      Array.Copy(buffer, 0, a, 0, Length);
      return a;
    }

    /// <summary>
    /// Returns the length of the buffer
    /// </summary>
    public int Size() {
      return Length;
    }
  }
}
