/*
 * Writes values in the binary layout through the wrapped jzr and ignores every field name, so only
 * order identifies fields. A null string or byte array becomes a -1 length; otherwise the length
 * comes first, then the bytes. Collections and dictionaries record only their count here, and
 * struct and set markers write nothing.
 */
using System;
using System.Linq;

namespace Licensing {

  class BinaryDataWriter : IValueWriter {

    public static BinaryDataWriter Create(jzr d) {
      BinaryDataWriter checker_440 = new BinaryDataWriter(d);
      return checker_440;
    }

  private readonly jzr m_output;

  public BinaryDataWriter(jzr output) {
    m_output = output;
  }

  public void WriteByte(byte v, string name) {
    m_output.J(v);
  }

  public void WriteBoolean(bool v, string name) {
    m_output.h(v);
  }

  public void WriteInt32(int v, string name) {
    m_output.p(v);
  }

  public void WriteInt64(long v, string name) {
    m_output.d(v);
  }

  public void WriteSingle(float v, string name) {
    m_output.X(v);
  }

  public void WriteDouble(double v, string name) {
    m_output.o(v);
  }

  public void WriteString(string v, string name) {
    if (v == null) {
      WriteInt32(-1, "len");
    } else {
      // The prefix is the UTF-8 byte count, not the character count, so "é" writes 2 followed by
      // two bytes.
      byte[] bytes = System.Text.Encoding.UTF8.GetBytes(v);
      WriteInt32(bytes.Length, "len");
      m_output.Y(bytes, 0, bytes.Length);
    }
  }

  public void WriteBytes(byte[] v, string name) {
    if (v == null) {
      m_output.p(-1);
    } else {
      m_output.p(v.Length);
      m_output.g(v);
    }
  }

	/// <summary>
	/// A null serializer writes nothing at all, not even a null marker.
	/// </summary>
	public void WriteVisitable(IValueSerializer r, string name) {
		if (r == null) {
			return;
		}
      r.UP(this, name);
	}

	public void WriteStructStart(IValueSerializer v, string name) {
	}

	public void WriteStructEnd(IValueSerializer v, string name) {}

	public void WriteCollection<c>(System.Collections.Generic.IEnumerable<c> v,
			string name) {
		if (v == null) {
			WriteInt32(-1, name);
		} else {
			// Count() from System.Linq may enumerate the whole sequence to count it.
			WriteInt32(v.Count(), name);
		}
	}

	public void WriteSet<c>(
			System.Collections.Generic.IEnumerable<c> v, string name) {}

	public void WriteDictionary(System.Collections.Generic.
			SortedDictionary<string, string> v, string name) {
		WriteInt32(v.Count, name);
	}

	public void WriteSortedDictionary(System.Collections.Generic.
			SortedDictionary<string, string> v, string name) {}
}

}
