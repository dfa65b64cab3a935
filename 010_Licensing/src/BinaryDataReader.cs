/*
 * Reads values back from a binary stream through the wrapped jzG, one primitive per call. The name
 * argument is ignored everywhere, so values can only be read back in the order they were written.
 * Strings, byte arrays and arrays start with a 32-bit count, and -1 stands for null.
 */
using System.Linq;
using System.Text;

namespace Licensing {
  class BinaryDataReader : IValueReader {
	private readonly jzG m_input;

	public static BinaryDataReader Create(jzG input) {
      BinaryDataReader checker_381 = new BinaryDataReader(input);
      return checker_381;
	}

	public BinaryDataReader(jzG input) {
		m_input = input;
	}

	public byte ReadByte(string name) {
      byte checker_382 = m_input.l();
      return checker_382;
	}

	public bool ReadBoolean(string name) {
      bool checker_383 = m_input.V();
      return checker_383;
	}

	public int ReadInt32(string name) {
      int checker_384 = m_input.a();
      return checker_384;
	}

	public long ReadInt64(string name) {
      long checker_385 = m_input.o();
      return checker_385;
	}

	public float ReadSingle(string name) {
      float checker_386 = m_input.b();
      return checker_386;
	}

	public double ReadDouble(string name) {
      double checker_387 = m_input.h();
      return checker_387;
	}

	public string ReadString(string name) {
		int size = m_input.a();
		if (size == -1) {
          string checker_389 = null;
          return checker_389;
		}
		// Any other negative length, or one above jBv.T(), is rejected before any bytes are read.
		if ((size < 0) || (size > jBv.T())) {
			throw new System.IO.IOException(
				new StringBuilder().Append(
					"Unreasonable length = ")
					.Append(size).ToString());
		}
		// For example, a prefix of 3 reads three bytes and decodes them as UTF-8.
		byte[] bytes = m_input.d(size);
      string checker_390 = Encoding.UTF8.GetString(bytes);
      return checker_390;
	}

	public byte[] ReadBytes(string name) {
		int size = ReadInt32(name);
		if (size == -1) {
          byte[] checker_391 = null;
          return checker_391;
		}
		if ((size < 0) || (size > jBv.T())) {
			throw new System.IO.IOException(
				new StringBuilder().Append(
					"Unreasonable length = ")
					.Append(size).ToString());
		}
		byte[] bytes = m_input.d(size);
      byte[] checker_392 = bytes;
      return checker_392;
	}

	public void Visit(IValueSerializer s, string name) {
      s.Ut(this, name);
	}

	/// <summary>
	/// Struct and map boundaries take up no bytes, so these markers read nothing.
	/// </summary>
	public void BeginStruct(string name) {}

	public void EndStruct(string name) {}

	public ICursor OpenArray(string name) {
		int size = ReadInt32(name);

		if (size == -1) {
          ICursor checker_393 = null;
          return checker_393;
		}

      ICursor checker_394 = new BinaryDataReader.CountedSection(size);
      return checker_394;
	}

	public void BeginMap(string name) {}

	/// <summary>
	/// There is no null case here: a prefix of -1 yields a cursor whose MoveNext is false at once.
	/// </summary>
	public ICursor OpenSection(string name) {
      ICursor checker_395 = new CountedSection(ReadInt32(name));
      return checker_395;
	}

	public void EndMap(string name) {}

    /// <summary>
    /// MoveNext is true while the count is positive, and each Reset takes one off, so a count of 2
    /// gives two true results when Reset follows each.
    /// </summary>
    private sealed class CountedSection : ICursor {
      private int m_size;

      internal CountedSection(int size) {
		m_size = size;
      }

      public bool MoveNext() {
		return m_size > 0;
      }

      public void Reset() {
		m_size--;
      }
    }
  }
}
