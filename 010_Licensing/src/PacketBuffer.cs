/*
 * Builds and parses byte packets in a growable array with one shared cursor. Writes append at
 * Position, grow the array when needed and raise Length. Reads consume from Position and throw
 * once they would pass Length. Multi-byte integers go through the NumberEncoder returned by the
 * virtual CreateEncoder, so a subclass picks the byte layout. Strings and byte arrays are framed
 * either by a 4-byte length prefix or by a zero terminator.
 */
namespace Licensing
{
    using System;

    internal class PacketBuffer
    {
        /// <summary>
        /// Buffer may be longer than the data it holds; Length counts only the valid bytes, and
        /// reads are bounded by Length, not by Buffer.Length.
        /// </summary>
        protected internal byte[] Buffer = Constants.dql;
        protected internal int Length = 0;
        protected internal NumberEncoder Encoder = null;
        /// <summary>
        /// Single cursor shared by reads and writes; callers mixing both must move it with
        /// SetPosition or ResetPosition.
        /// </summary>
        protected internal int Position = 0;

        internal PacketBuffer()
        {
            // CreateEncoder is virtual and is called here, before any other constructor body runs,
            // so a subclass's encoder is already in place when SetSegment or a later write uses
            // it.
            this.Encoder = this.CreateEncoder();
        }

        internal PacketBuffer(byte[] data, int offset, int count) : this()
        {
            this.SetSegment(data, offset, count);
        }

        internal PacketBuffer(byte[] data) : this(data, 0, data.Length)
        {
        }

        internal PacketBuffer(int capacity) : this(new byte[capacity])
        {
            // SetBuffer set Length to the full capacity; clearing it gives a preallocated, empty
            // buffer whose writes start at index 0.
            this.Length = 0;
        }

        protected internal virtual NumberEncoder CreateEncoder()
        {
            NumberEncoder encoder = new ForwardEncoder();
            return encoder;
        }

        public void SetBuffer(byte[] data)
        {
            this.Buffer = data;
            this.Length = data.Length;
        }
        public void SetSegment(byte[] data, int offset, int count)
        {
            // Only a whole array (offset 0, count equal to its length) is adopted directly, so
            // changes to it show in this buffer; any other range goes through StringUtil.q.
            bool partial = (offset != 0) || (count != data.Length);
            if (!partial)
            {
                this.SetBuffer(data);
            }
            else
            {
                this.SetBuffer(StringUtil.q(data, offset, count));
            }
        }
        public byte GetByte(int index)
        {
            byte value = this.Buffer[index];
            return value;
        }
        public void SetInt16At(int index, long value)
        {
            this.Encoder.WriteNumber(value, this.Buffer, index, 2);
        }
        public int GetInt16At(int index)
        {
            // The cast to short keeps the low 16 bits as signed, so a stored value of 65535 comes
            // back as -1.
            int value = (short) this.Encoder.ReadNumber(this.Buffer, index, 2);
            return value;
        }
        public void SetInt32At(int index, long value)
        {
            this.Encoder.WriteNumber(value, this.Buffer, index, 4);
        }
        public void SetInt24At(int index, int value)
        {
            this.Encoder.WriteNumber((long) value, this.Buffer, index, 3);
        }
        public int GetInt24At(int index)
        {
            int value = (int) this.Encoder.ReadNumber(this.Buffer, index, 3);
            return value;
        }
        public byte[] CopyRange(int index, int count)
        {
            byte[] result = StringUtil.q(this.Buffer, index, count);
            return result;
        }
        public virtual int GetLength()
        {
            int length = this.Length;
            return length;
        }
        public virtual void CopyTo(int index, int count, byte[] target, int targetOffset)
        {
            // Clamps count first to the bytes left after index and then to the room in target:
            // Length 10, index 6, count 8 and a 5-byte target at offset 2 gives min(4, 8) = 4,
            // then min(3, 4) = 3 bytes copied.
            count = Math.Min(this.Length - index, count);
            count = Math.Min(target.Length - targetOffset, count);
            ArrayUtilities.CopyBytes(this.Buffer, index, target, targetOffset, count);
        }
        public int GetPosition()
        {
            int position = this.Position;
            return position;
        }
        public void SetPosition(int position)
        {
            this.Position = position;
        }
        public void Reset()
        {
            this.Buffer = Constants.dql;
            this.Position = this.Length = 0;
        }
        public void ResetPosition()
        {
            this.Position = 0;
        }
        public int GetRemaining()
        {
            int remaining = (this.GetLength() - this.GetPosition());
            return remaining;
        }
        public virtual byte[] ToArray()
        {
            byte[] result;
            // When Length equals the array size, the caller gets the internal array itself, not a
            // copy.
            bool exact = (this.Length == this.Buffer.Length);
            if (!exact)
            {
                result = StringUtil.q(this.Buffer, 0, this.Length);
            }
            else
            {
                result = this.Buffer;
            }
            return result;
        }
        public byte[] GetBuffer()
        {
            byte[] buffer = this.Buffer;
            return buffer;
        }
        public byte[] CopyFrom(int index)
        {
            byte[] result = StringUtil.q(this.Buffer, index, this.Length - index);
            return result;
        }
        protected internal void EnsureCapacity(int count)
        {
            // Growth is measured from Position, not Length, and the new array is exactly Position
            // + count long: Buffer.Length 10, Position 8, count 4 gives missing 2 and a 12-byte
            // array.
            int missing = ((this.Position + count) - this.Buffer.Length);
            byte[] grown;
            bool enough = missing <= 0;
            if (!enough)
            {
                grown = new byte[this.Buffer.Length + missing];
                // Only the bytes before Position are carried over to the grown array.
                ArrayUtilities.CopyBytes(this.Buffer, 0, grown, 0, this.Position);
                this.Buffer = grown;
            }
        }
        public void WriteBytes(byte[] data)
        {
            this.WriteSegment(data, 0, data.Length);
        }
        public void WriteSegment(byte[] data, int offset, int count)
        {
            this.EnsureCapacity(count);
            ArrayUtilities.CopyBytes(data, offset, this.Buffer, this.Position, count);
            this.Position += count;
            // Length is raised by count whatever Position was, so it matches the written data only
            // while Position stays at the end.
            this.Length += count;
        }
        public void WriteCString(string text)
        {
            byte[] bytes = StringUtil.jh(text);
            int count;
            // The scan stops at the first zero byte, so encoded text containing a zero is cut off
            // there.
            for (count = 0; count < bytes.Length && (bytes[count] != 0); count++){}
            this.WriteSegment(bytes, 0, count);
            // A terminator is always added after the written bytes, whether or not the scan
            // stopped early.
            this.WriteByte(0);
        }
        public void WriteByte(int value)
        {
            this.AppendByte((byte) value);
        }
        public void AppendByte(byte value)
        {
            this.EnsureCapacity(1);
            byte[] buffer = this.Buffer;
            buffer[this.Position++] = value;
            this.Length++;
        }
        public void WriteUInt16(int value)
        {
            this.WriteNumber((long) value, 2);
        }
        public void WriteInt16(short value)
        {
            this.WriteNumber((long) value, 2);
        }
        public void WriteUInt24(int value)
        {
            this.WriteNumber((long) value, 3);
        }
        public void WriteUInt32(int value)
        {
            this.WriteNumber((long) value, 4);
        }
        public void WriteInt32(long value)
        {
            this.WriteNumber(value, 4);
        }
        public void WriteInt64(long value)
        {
            this.WriteNumber(value, 8);
        }
        /// <summary>
        /// Shared by every fixed-width write: reserve room, encode at Position, then advance
        /// Position and Length by size.
        /// </summary>
        private void WriteNumber(long value, int size)
        {
            this.EnsureCapacity(size);
            this.Encoder.WriteNumber(value, this.Buffer, this.Position, size);
            this.Position += size;
            this.Length += size;
        }
        public void WriteString(string text)
        {
            this.WriteByteArray(StringUtil.jh(text));
        }
        public virtual void WriteByteArray(byte[] data)
        {
            this.WritePrefixedBytes(data, 0, data.Length);
        }
        public void WritePrefixedBytes(byte[] data, int offset, int count)
        {
            // Reserves room for the 4-byte length prefix and the data together.
            this.EnsureCapacity(count + 4);
            this.WriteUInt32(count);
            this.WriteSegment(data, offset, count);
        }
        public void WriteFill(int count)
        {
            this.EnsureCapacity(count);
            // The count bytes at Position are handed to CryptoHelper.i rather than copied from a
            // caller's array.
            CryptoHelper.i(this.Buffer, this.Position, count);
            this.Position += count;
            this.Length += count;
        }
        protected internal void EnsureAvailable(int count)
        {
            // Checked against Length, not Buffer.Length, so spare capacity past the data never
            // counts as readable.
            bool available = (this.Position + count) <= this.Length;
            if (!available)
            {
                throw new Http2Exception(0, "Packet too short.");
            }
        }
        public int ReadBytes(byte[] target, int offset, int count)
        {
            // Unlike ReadExactBytes, this silently reads fewer bytes when fewer remain and reports
            // the real count.
            count = Math.Min(this.Length - this.Position, count);
            ArrayUtilities.CopyBytes(this.Buffer, this.Position, target, offset, count);
            this.Position += count;
            int read = count;
            return read;
        }
        public byte[] ReadExactBytes(int count)
        {
            // The check comes first, so a short packet throws and leaves Position unchanged.
            this.EnsureAvailable(count);
            byte[] data = new byte[count];
            this.ReadBytes(data, 0, count);
            byte[] result = data;
            return result;
        }
        public byte[] ReadRemaining()
        {
            byte[] data = this.ReadExactBytes(this.Length - this.Position);
            return data;
        }
        public string ReadCString()
        {
            int end = 0;
            // Scans from Position to the first zero byte or to Length, whichever comes first.
            for (end = this.Position; (end < this.Length) && (this.Buffer[end] != 0); end++){}
            bool missing = end > this.Length;
            if (missing)
            {
                string message = "Could not find null terminator for string.";
                throw new Http2Exception(0, message);
            }
            string text = StringUtil.a(this.Buffer, this.Position, end - this.Position);
            // Skips the terminator so the next read starts after it.
            this.Position = end + 1;
            string result = text;
            return result;
        }
        public byte ReadByte()
        {
            this.EnsureAvailable(1);
            byte[] buffer = this.Buffer;
            byte value = buffer[this.Position++];
            return value;
        }
        public long ReadInteger(int size)
        {
            this.EnsureAvailable(size);
            long value = this.Encoder.ReadNumber(this.Buffer, this.Position, size);
            this.Position += size;
            long result = value;
            return result;
        }
        public short ReadInt16()
        {
            short value = (short) this.ReadInteger(2);
            return value;
        }
        public int ReadInt24()
        {
            // The value is not sign-extended, so a 3-byte read stays non-negative.
            int value = (int) this.ReadInteger(3);
            return value;
        }
        public int ReadInt32()
        {
            // The cast keeps only the low 32 bits of the decoded long.
            int value = (int) this.ReadInteger(4);
            return value;
        }
        public long ReadInt64()
        {
            long value = this.ReadInteger(8);
            return value;
        }
        public string ReadString()
        {
            string text = StringUtil.jf(this.ReadPrefixedBytes());
            return text;
        }
        public virtual byte[] ReadPrefixedBytes()
        {
            // Reads the 4-byte length prefix written by WritePrefixedBytes, then exactly that many
            // bytes.
            byte[] data = this.ReadExactBytes(this.ReadInt32());
            return data;
        }
        public virtual byte[] ReadBitField()
        {
            // The prefix counts bits, rounded up to whole bytes: 13 bits gives (13 + 7) / 8 = 2
            // bytes.
            byte[] data = this.ReadExactBytes((this.ReadInt32() + 7) / 8);
            return data;
        }
    }
}
