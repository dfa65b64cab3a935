/*
 * Wraps a Stream, defaulting to an empty MemoryStream, with implicit conversions both ways that
 * map null to null. ReadRange reports end of data as -1. WriteInt, WriteLong and WriteChar each
 * write only the low byte. ToByteArray returns contents only for a memory stream and null
 * otherwise, while ReadToEnd also drains other streams.
 */
using System.Data.SqlTypes;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data.Common;

using System.IO;

namespace Licensing
{
internal class ByteStream
{
	protected internal Stream Stream;
	internal ByteStream(Stream stream) 
	{
		Stream = stream;
	}
	internal ByteStream() : this(new System.IO.MemoryStream())
	{
	}

	public static implicit operator Stream(ByteStream source)
	{
		Stream result = source != null ? source.Stream : null;
		return result;
	}
	public static implicit operator ByteStream( Stream source)
	{
		ByteStream result = source == null ? null : new ByteStream(source);
		return result;
	}
	public virtual bool IsSeekable()
	{
		bool seekable = this.Stream.CanSeek ;
		return seekable;
	}
	public virtual int GetLength()
	{
		// Bytes left after the current position, masked to a non-negative int; needs a stream that
		// supports Length.
		int length = (int) ((Stream.Length - Stream.Position) & 0x7fffffff);
		return length;
	}
	public virtual long SeekTo(long offset)
	{
		// Moves relative to the current position, not the start, and returns the new absolute
		// position.
		long position = this.Stream.Seek (offset, SeekOrigin.Current );
		return position;
	}
	public virtual int ReadSingleByte()
	{
		int value = Stream.ReadByte ();
		return value;
	}
	public virtual int ReadBytes(byte[] buffer)
	{
		int count = ReadRange(buffer, 0, buffer.Length);
		return count;
	}
	public virtual int ReadRange(byte[] buffer, int offset, int count)
	{
		int read = Stream.Read(buffer, offset, count);
		// A zero-byte read becomes -1, matching ReadByte's end-of-stream value.
		int result = read == 0 ? -1 : read;
		return result;
	}
	public virtual void WriteString(string text)
	{
		WriteBytes(StringUtil.jh(text));
	}
	public virtual void WriteInt(int value)
	{
		// The cast keeps only the lowest 8 bits, e.g. 0x1234 writes 0x34.
		Stream.WriteByte((byte)(value));
	}
	public virtual void WriteLong(long value)
	{
		Stream.WriteByte((byte)(value));
	}
	public virtual void WriteChar(char value)
	{
		Stream.WriteByte((byte)(value));
	}
	public virtual void WriteRange(byte[] buffer, int offset, int count)
	{
		Stream.Write(buffer, offset, count);
	}
	public virtual void WriteBytes(byte[] buffer)
	{
		WriteRange(buffer, 0, buffer.Length);
	}
	public virtual byte[] ToByteArray()
	{
		byte[] bytes = (Stream as MemoryStream) != null ?
					((MemoryStream) Stream).ToArray() : null;
		return bytes;
	}
	public virtual void CloseStream()
	{
		if (Stream != null)
			Stream.Close();
	}
	public virtual void FlushStream()
	{
		Stream.Flush();
	}
	public virtual byte[] ReadToEnd()
	{
		MemoryStream memory;
		byte[] buffer;
		int read;
		byte[] result;
		// A memory stream yields its whole buffer regardless of position; any other stream is
		// copied from its current position in 16 KB chunks until Read returns 0.
		if ((Stream as MemoryStream) != null)
			result = ((MemoryStream)Stream).ToArray();
		else
		{
			memory = new MemoryStream();
			try
			{
				buffer = new byte[16384];
				while ((read = Stream.Read(buffer, 0, buffer.Length)) > 0)
					memory.Write(buffer, 0, read);
				result = memory.ToArray();
			}
			finally
			{
				if (memory != null)
					memory.Dispose();
			}
		}
		return result;
	}
}
}
