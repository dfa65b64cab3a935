/*
 * Provides two growable stacks, a cursor over tokens split from a dotted or bracketed path
 * expression, a reader for a packed list of binary entry records, and a writer that extracts one
 * part's bytes from a larger source. EntryArchive.Load decodes its source text into a PacketBuffer
 * and reads EntryHeader records until the buffer is exhausted, and TryFindPath then looks one up
 * by id. MimePartWriter.Write wraps its file, byte-array or caller stream in a BoundedStream
 * limited to the part's range. It runs the bytes through its decoder into a temporary file or
 * memory buffer and records the output on the part. Option reads and writes for the writer all go
 * through GetOption.
 */
using System;
namespace Licensing
{
  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  // An int stack.
  //
  internal sealed class IntStack
  {
    //--------------------------------------------------------------------
    // reset
    //--------------------------------------------------------------------
    public void Reset()
    {
      // Only the count is cleared; old values stay in the array and are overwritten by later
      // pushes, so capacity never shrinks.
      count = 0;
    }

    //--------------------------------------------------------------------
    // push
    //--------------------------------------------------------------------
    public void Push(int value)
    {
      {
        // The value is stored first and the array grown afterwards. After every push count stays
        // below capacity, so the next push always has a free slot: the 16th push fills slot 15,
        // then capacity becomes 32.
        int[] array = items;
        (array)[count++] = value;
        if (count == capacity)
        {
          {
            capacity *= 2;
            {
              int[] grown = new int[capacity];
              // The count passed here equals the old capacity, because growth happens only when
              // the array is exactly full.
              ArrayUtilities.CopyBytes(items, 0, grown, 0, count);
              items = grown;
            }
          }
        }
      }
    }

    /// <summary>
    /// Pop and Peek do not check for an empty stack; with count 0 the index -1 throws
    /// IndexOutOfRangeException, and Pop would have decremented count to -1 before that throw.
    /// </summary>
    public int Pop()
    {
      {
        return items[count = count - 1];
      }
    }

    public int Peek()
    {
      {
        return items[count - 1];
      }
    }

    public int Count()
    {
      {
        return count;
      }
    }

    /// <summary>
    /// items, capacity and count together hold the invariant that count is less than capacity once
    /// Push returns.
    /// </summary>
    private int[] items = new int[16];
    private int capacity = 16;
    private int count = 0;
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class StringStack
  {
    //--------------------------------------------------------------------
    // push
    //--------------------------------------------------------------------
    public void Push(string name)
    {
      {
        // Unlike IntStack, this stack grows before writing, so names and values are always
        // enlarged together and stay the same length.
        if (count == capacity)
        {
          {
            capacity *= 2;
            {
              string[] newNames = new string[capacity];
              ArrayUtilities.CopyBytes(names, 0, newNames, 0, count);
              names = newNames;
            }

            {
              int[] newValues = new int[capacity];
              ArrayUtilities.CopyBytes(values, 0, newValues, 0, count);
              values = newValues;
            }
          }
        }

        // A pushed name always starts with value 0, whatever the previous occupant of that slot
        // held; SetTopValue or IncrementTop change it later.
        names[count] = name;
        values[count] = 0;
        count = count + 1;
      }
    }

    /// <summary>
    /// Only count moves; the name and value stay in the arrays until a later Push overwrites them.
    /// </summary>
    public void Pop()
    {
      count = count - 1;
    }

    /// <summary>
    /// The marker is a single int kept apart from the stack; Push and Pop never change it.
    /// </summary>
    public void SetMarker(int value)
    {
      marker = value;
    }

    public int GetMarker()
    {
      {
        return marker;
      }
    }

    public string Peek()
    {
      {
        return names[count - 1];
      }
    }

    /// <summary>
    /// ItemAt and ValueAt index from the bottom, so index 0 is the first name pushed. Indices at or
    /// above Depth() are not rejected and can return stale entries left behind by Pop.
    /// </summary>
    public string ItemAt(int index)
    {
      {
        return names[index];
      }
    }

    public void SetTopValue(int value)
    {
      values[count - 1] = value;
    }

    public int ValueAt(int index)
    {
      {
        return values[index];
      }
    }

    /// <summary>
    /// Like Peek and SetTopValue, this reads slot count-1 and throws when the stack is empty.
    /// </summary>
    public void IncrementTop()
    {
      values[count - 1] = values[count - 1] + 1;
    }

    public int Depth()
    {
      {
        return count;
      }
    }

    /// <summary>
    /// names[i] and values[i] describe the same stack slot; both arrays are replaced together
    /// during growth.
    /// </summary>
    private string[] names = new string[16];
    private int[] values = new int[16];
    private int capacity = 16;
    private int count = 0;
    /// <summary>
    /// Set only through SetMarker; its meaning comes from the callers.
    /// </summary>
    private int marker = 0;
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class PathCursor
  {
    //--------------------------------------------------------------------
    // init
    //--------------------------------------------------------------------
    public void Load(string path)
    {
      {
        // Loading a new path discards earlier tokens and rewinds the cursor to the first token.
        tokens = Tokenize(path);
        position = 0;
      }
    }

    //--------------------------------------------------------------------
    // nextToken
    //--------------------------------------------------------------------
    public string Next()
    {
      {
        // Returns null both before Load and after the last token, so callers can loop until null.
        if (tokens != null && HasNext())
        {
          {
            return (string)tokens.GetItem(position++);
          }
        }

        return null;
      }
    }

    //--------------------------------------------------------------------
    // hasMoreTokens
    //--------------------------------------------------------------------
    public bool HasNext()
    {
      {
        return tokens != null && position < tokens.CountItems();
      }
    }

    //--------------------------------------------------------------------
    // isPathExpression
    //--------------------------------------------------------------------
    public static bool IsPathExpression(string text)
    {
      {
        // The first check on text decides the false result for unusable input; every later branch
        // reads text[0].
        if (StringUtil.jE(text))
        {
          return false;
        }
        else if (text[0] == '$')
        {
          return true;
        }
        else if (text[0] == '/')
        {
          return false;
        }
        else if (text.IndexOf("['") >= 0 && text.IndexOf("']") > 0)
        {
          return true;
        }
        else
        {
          {
            // Otherwise the first dot must not be the first character and must be followed by a
            // character other than '.' or '/'. So "a.b" is true, while ".a", "a.", "a..b" and
            // "a./b" are false.
            int dot = text.IndexOf('.');
            if (dot > 0 && text.Length > dot + 1 && text[dot + 1] != '.' && text[dot + 1] != '/')
            {
              return true;
            }
            else
            {
              return false;
            }
          }
        }
      }
    }

    //--------------------------------------------------------------------
    // tokenize
    //--------------------------------------------------------------------
    private static AttributeList Tokenize(string path)
    {
      {
        AttributeList result = new AttributeList();
        int start = 0;
        int length = path.Length;
        char current;
        // The initial previous value '0' is only a placeholder that matches neither '.' nor a
        // quote, so the first character is never treated as following one.
        char previous = '0';
        if (length <= 0)
        {
          return result;
        }

        for (int i = 0; i < length; ++i)
        {
          current = path[i];
          {
            {
              char ch = current;
              if (ch == '.')
              {
                // A second consecutive dot adds a ".." token instead of an empty segment; in
                // "a..b" the tokens passed are "a", "..", "b".
                if (previous == '.')
                {
                  result.Add("..");
                }
                else if (i - start > 0)
                {
                  // The pending segment runs from start up to the dot, and the dot itself is
                  // dropped by moving start past it.
                  result.Add(StringUtil.X(path, start, i));
                }

                start = i + 1;
              }
              else if (ch == '[')
              {
                if (i - start > 0)
                {
                  result.Add(StringUtil.X(path, start, i));
                }

                // start is set to the '[' itself rather than past it, so the closing branch can
                // tell the bracket's position.
                start = i;
              }
              else if (ch == ']')
              {
                // For a quoted key such as ['c'] the bounds start+2 and i-1 skip the bracket and
                // the quote at each end. An unquoted index such as [0] is passed with both
                // brackets, from start to i+1.
                if (previous == '\'')
                {
                  result.Add(StringUtil.X(path, start + 2, i - 1));
                }
                else
                {
                  result.Add(StringUtil.X(path, start, i + 1));
                }

                start = i + 1;
              }
            }

            previous = current;
          }
        }

        // Text after the last separator becomes the final token; for "a.b['c'].d" the pieces are
        // "a", "b", the quoted key c, and "d".
        if (start < length)
        {
          result.Add(StringUtil.qq(path, start));
        }

        return result;
      }
    }

    /// <summary>
    /// null until Load runs, which makes Next return null and HasNext false.
    /// </summary>
    private AttributeList tokens = null;
    private int position = 0;
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class EntryHeader
  {
    //--------------------------------------------------------------------
    // constructor
    //--------------------------------------------------------------------
    public EntryHeader()
    {
      {
        length = 0;
        this.nameCount = 0;
        extra = 0;
        offset = 0;
        flags = 0;
        trailer = 0;
        this.id = 0;
      }
    }

    public int length;
    public int nameCount;
    public int extra;
    public int offset;
    public int flags;
    public int trailer;
    public int id;
    public TextBuilder text = new TextBuilder();
    public StringList labels = new StringList();
    public ByteWriter blob = new ByteWriter();

    //--------------------------------------------------------------------
    // read
    //--------------------------------------------------------------------
    public void Read(int version, PacketBuffer buffer)
    {
      // length counts the bytes after this int32 field, so the position is taken only after the
      // read.
      length = buffer.ReadInt32();
      int start = buffer.GetPosition();
      this.nameCount = buffer.ReadInt16();
      // The name text and each label are length-prefixed: an int16 byte count followed by that
      // many bytes.
      text.jv(buffer.ReadExactBytes(buffer.ReadInt16()));
      int i = 0;
      for (; i < this.nameCount; ++i)
      {
        labels.h(StringUtil.jf(buffer.ReadExactBytes(buffer.ReadInt16())));
      }

      // The extra int32 is present for every version except 1.
      if (version != 1)
      {
        extra = buffer.ReadInt32();
      }

      offset = buffer.ReadInt32();
      flags = buffer.ReadByte();
      this.id = buffer.ReadInt16();
      // The blob length is read once and used both to take the bytes and as the length handed to
      // blob.
      int blobLength = buffer.ReadInt16();
      blob.h(buffer.ReadExactBytes(blobLength), blobLength);
      // The optional trailer is read only if at least 4 of the declared bytes remain. With length
      // 30 and 26 bytes used since start, 30 - 26 = 4, so it is read; with 27 used it is not.
      if (length - buffer.GetPosition() + start >= 4)
      {
        trailer = buffer.ReadInt32();
      }
    }
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class EntryArchive
  {
    /// <summary>
    /// The first header byte of the decoded source.
    /// </summary>
    public int version;
    /// <summary>
    /// The second header byte, which Load also hands to every EntryHeader.Read as its version
    /// argument.
    /// </summary>
    public int entryCount;
    //--------------------------------------------------------------------
    // read
    //--------------------------------------------------------------------
    public void Load()
    {
      {
        // The bytes come from the source text; there is no per-entry count, and records are read
        // back to back until none remain.
        byte[] bytes = CertificateHelper.mF(source.X());
        PacketBuffer buffer = new PacketBuffer(bytes);
        version = buffer.ReadByte();
        entryCount = buffer.ReadByte();
        // If a record's declared sizes run past the end of the buffer, the failure comes from
        // PacketBuffer and is not caught here.
        while (buffer.GetRemaining() > 0)
        {
          {
            EntryHeader entry = new EntryHeader();
            entry.Read(entryCount, buffer);
            entries.Add(entry);
          }
        }
      }
    }

    //--------------------------------------------------------------------
    // fill
    //--------------------------------------------------------------------
    public bool TryFindPath(int id)
    {
      // No lookup is made unless this check on source passes; otherwise the result is false and
      // result, info and path keep their previous contents.
      if (source.W() > 0)
      {
        {
          for (int i = 0; i < entries.CountItems(); ++i)
          {
            {
              EntryHeader entry = (EntryHeader)entries.GetItem(i);
              // The first entry whose id matches wins; later entries with a duplicate id are never
              // reached.
              if (id == entry.id)
              {
                {
                  result.i(entry.blob.r(), entry.blob.q());
                  info.jG(entry.text);
                  {
                    // path receives each label in order, with "/" passed before every label except
                    // the first, so labels x, y, z give x/y/z.
                    path.e();
                    for (int j = 0; j < entry.nameCount; ++j)
                    {
                      if (j != 0)
                      {
                        path.jc("/");
                      }

                      path.jc(entry.labels.i(j));
                    }
                  }

                  return true;
                }
              }
            }
          }
        }
      }

      return false;
    }

    /// <summary>
    /// Filled by Load, which appends to it, so loading twice keeps the entries of both loads.
    /// </summary>
    public AttributeList entries = new AttributeList();
    public TextBuilder source = new TextBuilder();
    public TextBuilder result = new TextBuilder();
    public TextBuilder info = new TextBuilder();
    public TextBuilder path = new TextBuilder();
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class ItemHolder
  {
    public ItemHolder()
    {
    }

    public AttributeList Items = new AttributeList();
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class RawBlock
  {
    public RawBlock()
    {
    }

    public int size;
    public byte[] data;
    public byte[] trailer;
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class MimePartWriter : OptionBase
  {
    //--------------------------------------------------------------------
    // constructor
    //--------------------------------------------------------------------
    public MimePartWriter(object owner, object parent)
      : base(parent)
    {
      if (owner is ParseListener)
      {
        listener = (ParseListener)owner;
      }

      InitVariables();
    }

    //--------------------------------------------------------------------
    // initVariables
    //--------------------------------------------------------------------
    private void InitVariables()
    {
      // The decoder gets its input (L) and output (w) streams only for the duration of a Write
      // call; both are cleared again in Write's finally block.
      this.decoder = new Hasher(null, new object());
      this.counter = 0;
      sourceType = 0;
      boundary = "boundary";
      maxParts = 100;
      this.dontQuoteBoundary = false;
      includeHeaders = false;
      allowBlankLineBeforeHeaders = false;
      headerBytes = Constants.dql;
      sourceBytes = Constants.dql;
      totalLength = 0L;
      partIndex = 0;
      this.dontFoldHeaders = false;
      ignoreInvalidQPEncoding = false;
      enabled = true;
      tempFilePath = "";
      parts = new AttributeList();
      this.sourceStream = null;
      outputStream = null;
      requireVersionHeader = false;
      autoJapaneseCharset = false;
      allowMissingBoundary = false;
      sanitizeFilename = false;
      // The body PartInfo is created last, after the other fields are set, because it is
      // constructed with this writer.
      bodyInfo = CreateBodyInfo();
    }

    //--------------------------------------------------------------------
    // setDontFoldHeaders
    //--------------------------------------------------------------------
    public void SetDontFoldHeaders(bool value)
    {
      this.dontFoldHeaders = value;
    }

    //--------------------------------------------------------------------
    // getDontFoldHeaders
    //--------------------------------------------------------------------
    public bool GetDontFoldHeaders()
    {
      {
        return this.dontFoldHeaders;
      }
    }

    //--------------------------------------------------------------------
    // getAutoJapaneseCharset
    //--------------------------------------------------------------------
    public bool GetAutoJapaneseCharset()
    {
      {
        return autoJapaneseCharset;
      }
    }

    //--------------------------------------------------------------------
    // setAutoJapaneseCharset
    //--------------------------------------------------------------------
    public void SetAutoJapaneseCharset(bool value)
    {
      autoJapaneseCharset = value;
    }

    //--------------------------------------------------------------------
    // getAllowMissingBoundary
    //--------------------------------------------------------------------
    public bool GetAllowMissingBoundary()
    {
      {
        return allowMissingBoundary;
      }
    }

    //--------------------------------------------------------------------
    // setAllowMissingBoundary
    //--------------------------------------------------------------------
    public void SetAllowMissingBoundary(bool value)
    {
      allowMissingBoundary = value;
    }

    //--------------------------------------------------------------------
    // getSanitizeFilename
    //--------------------------------------------------------------------
    public bool GetSanitizeFilename()
    {
      {
        return sanitizeFilename;
      }
    }

    //--------------------------------------------------------------------
    // setSanitizeFilename
    //--------------------------------------------------------------------
    public void SetSanitizeFilename(bool value)
    {
      sanitizeFilename = value;
    }

    //--------------------------------------------------------------------
    // getProperty
    //--------------------------------------------------------------------
    protected internal override string GetOption(ConfigLine option)
    {
      if (option.q("TempFilePath"))
      {
        if (option.q())
        {
          return GetTempFilePath();
        }

        SetTempFilePath(option.l());
      }
      else if (option.q("MaxParts"))
      {
        if (option.q())
        {
          return string.Empty + GetMaxParts();
        }

        SetMaxParts(option.g());
      }
      else if (option.q("IncludeHeaders"))
      {
        if (option.q())
        {
          return string.Empty + includeHeaders;
        }

        includeHeaders = option.Y();
      }
      else if (option.q("RequireVersionHeader"))
      {
        if (option.q())
        {
          return string.Empty + requireVersionHeader;
        }

        requireVersionHeader = option.Y();
      }
      else if (option.q("DontFoldHeaders"))
      {
        if (option.q())
        {
          return string.Empty + GetDontFoldHeaders();
        }

        SetDontFoldHeaders(option.Y());
      }
      else if (option.q("FoldHeaders"))
      {
        if (option.q())
        {
          return string.Empty + !GetDontFoldHeaders();
        }

        SetDontFoldHeaders(!option.Y());
      }
      else if (option.q("DontQuoteBoundary"))
      {
        if (option.q())
        {
          return string.Empty + GetDontQuoteBoundary();
        }

        SetDontQuoteBoundary(option.Y());
      }
      else if (option.q("AllowBlankLineBeforeHeaders"))
      {
        if (option.q())
        {
          return string.Empty + GetAllowBlankLineBeforeHeaders();
        }

        this.SetAllowBlankLineBeforeHeaders(option.Y());
      }
      else if (option.q("IgnoreInvalidQPEncoding"))
      {
        if (option.q())
        {
          return string.Empty + ignoreInvalidQPEncoding;
        }

        ignoreInvalidQPEncoding = option.Y();
      }
      else if (option.q("AutoJapaneseCharset"))
      {
        if (option.q())
        {
          return string.Empty + this.GetAutoJapaneseCharset();
        }

        SetAutoJapaneseCharset(option.Y());
      }
      else if (option.q("AllowMissingBoundary"))
      {
        if (option.q())
        {
          return string.Empty + this.GetAllowMissingBoundary();
        }

        SetAllowMissingBoundary(option.Y());
      }
      else if (option.q("SanitizeFilename"))
      {
        if (option.q())
        {
          return string.Empty + GetSanitizeFilename();
        }

        SetSanitizeFilename(option.Y());
      }
      else if (option.q("AlternateCharsetNames"))
      {
        if (option.q())
        {
          return alternateCharsetNames;
        }

        alternateCharsetNames = option.n();
      }
      else if (option.q("BodyOffset") && option.q())
      {
        return (bodyInfo != null) ? (string.Empty + bodyInfo.G) : string.Empty;
      }
      else
      {
        return base.GetOption(option);
      }

      return string.Empty;
    }

    /// <summary>
    /// -1 means no limit and never trims; otherwise, with 150 stored parts and a value of 100,
    /// parts.SetLength(100) is called.
    /// </summary>
    public void SetMaxParts(int value)
    {
      maxParts = value;
      if (parts.CountItems() > value && value != -1)
      {
        parts.SetLength(value);
      }
    }

    public int GetMaxParts()
    {
      {
        return maxParts;
      }
    }

    public void SetTempFilePath(string value)
    {
      // The path is passed through StringUtil before being stored, so the stored value may differ
      // from the argument.
      tempFilePath = StringUtil.r(value);
    }

    public string GetTempFilePath()
    {
      {
        return tempFilePath;
      }
    }

    public bool GetDontQuoteBoundary()
    {
      {
        return this.dontQuoteBoundary;
      }
    }

    public void SetDontQuoteBoundary(bool value)
    {
      this.dontQuoteBoundary = value;
    }

    public bool GetAllowBlankLineBeforeHeaders()
    {
      {
        return allowBlankLineBeforeHeaders;
      }
    }

    public void SetAllowBlankLineBeforeHeaders(bool value)
    {
      allowBlankLineBeforeHeaders = value;
    }

    /// <summary>
    /// Wraps the source in a BoundedStream limited to the part's range (part.G as offset, part.j as
    /// length), decodes it according to part.q() into a temp file or memory, and stores the output
    /// on the part. For any sourceType other than 1, 2 or 6, input stays null.
    /// </summary>
    public void Write(PartInfo part, bool useTempFile)
    {
      ByteStream input = null;
      int startLength = 0;
      bool closeInput;
      string fileName;
      TempFile tempFile;
      int count;
      byte[] buffer;
      try
      {
        closeInput = true;
        switch (sourceType)
        {
        case 1:
          try
          {
            // When dqq.u() is non-empty it is passed along with sourceBytes to build the file
            // name; otherwise the name comes from sourceBytes alone.
            if (dqq.u().Length > 0)
            {
              fileName = StringUtil.qn(sourceBytes, dqq.u());
            }
            else
            {
              fileName = StringUtil.jf(sourceBytes);
            }

            input = new BufferedByteStream(new FileByteStream(fileName));
          }
          catch (System.IO.IOException)
          {
            // The message names bodyInfo.m rather than the computed file name.
            throw new Http2Exception(303, "Could not open file \"" + StringUtil.jf(bodyInfo.m) + "\".");
          }

          break;
        case 2:
          input = new ByteArrayStream(sourceBytes);
          break;
        case 6:
          input = this.sourceStream;
          try
          {
            // The length is saved before reading so the finally block can seek the caller's stream
            // afterwards. If the length cannot be read, 0 is kept.
            startLength = this.sourceStream.GetLength();
          }
          catch (System.IO.IOException)
          {
          }

          // A caller-supplied stream is not closed by the BoundedStream; the caller keeps
          // ownership.
          closeInput = false;
          break;
        }

        this.decoder.L = new BoundedStream(input, part.G, part.j, closeInput);
        tempFile = null;
        if (useTempFile)
        {
          try
          {
            tempFile = TempFile.CreateTemp(tempFilePath);
            // With useTempFile the output goes to a new file under tempFilePath, and failure to
            // create it surfaces as error 306.
            this.decoder.w = new CachedByteStream(new TempFileReader(tempFile));
          }
          catch (System.IO.IOException)
          {
            throw new Http2Exception(306, "Could not create temporary file.");
          }
        }
        else
        {
          this.decoder.w = new MemoryBuffer();
        }

        try
        {
          switch (part.q())
          {
          case 1:
            this.decoder.md(ignoreInvalidQPEncoding);
            break;
          case 2:
            this.decoder.Vj();
            break;
          case 5:
            this.decoder.VL();
            this.decoder.VQ();
            break;
          default:
          {
            // Any other encoding is copied unchanged in chunks of up to 65536 bytes until the
            // bounded input returns 0.
            buffer = new byte[65536];
            while ((count = this.decoder.L.ReadBytes(buffer)) > 0)
            {
              this.decoder.w.WriteRange(buffer, 0, count);
            }
          }

            break;
          }
        }
        catch (System.IO.IOException)
        {
          // An IOException from decoding or copying becomes error 304. Other exceptions pass
          // through, and the finally block still closes the streams.
          throw new Http2Exception(304, "Could not write to file.");
        }

        if (useTempFile)
        {
          // The part ends up pointing either at the temp file path or at the bytes taken from the
          // memory buffer, never both.
          part.hf(tempFile.GetPath());
        }
        else
        {
          part.m = ((MemoryBuffer)this.decoder.w).s();
        }
      }
      finally
      {
        // Cleanup runs on success and failure alike. The bounded input is closed except for a
        // caller stream (type 6), and its close passes closeInput on to the inner stream.
        if (this.decoder.L != null && 6 != sourceType)
        {
          try
          {
            this.decoder.L.CloseStream();
          }
          catch (System.IO.IOException)
          {
          }
        }

        if (this.decoder.w != null)
        {
          try
          {
            this.decoder.w.CloseStream();
          }
          catch (System.IO.IOException)
          {
          }
        }

        if (6 == sourceType)
        {
          if (this.sourceStream != null)
          {
            try
            {
              // Seeks the caller stream to its current length minus the length saved before
              // reading. When the length is unchanged this is position 0; close errors and seek
              // errors are ignored.
              this.sourceStream.SeekTo(((long)this.sourceStream.GetLength()) - ((long)startLength));
            }
            catch (System.IO.IOException)
            {
            }
          }
        }

        // Clearing both streams leaves the decoder without L or w between calls.
        this.decoder.L = null;
        this.decoder.w = null;
      }
    }

    protected internal PartInfo CreateBodyInfo()
    {
      PartInfo info = new PartInfo(false, this);
      return info;
    }

    protected internal PartInfo CreateDefaultInfo()
    {
      PartInfo info = new PartInfo(false, this);
      return info;
    }

    /// <summary>
    /// NotifyEvent and NotifyProgress do nothing unless the owner passed to the constructor was a
    /// ParseListener.
    /// </summary>
    public void NotifyEvent(int code, string text, byte[] data)
    {
      if (listener != null)
      {
        listener.G(code, text, data);
      }
    }

    public void NotifyProgress(int value)
    {
      if (listener != null)
      {
        listener.h(value);
      }
    }

    public void AddPart(PartInfo part)
    {
      parts.Add(part);
    }

    //--------------------------------------------------------------------
    // Variables
    //--------------------------------------------------------------------
    private Hasher decoder = null;
    private static System.Random random = new System.Random();
    private int counter = 0;
    private int sourceType = 0;
    private string boundary = "boundary";
    private int maxParts = 100;
    private bool dontQuoteBoundary = false;
    private bool includeHeaders = false;
    private bool allowBlankLineBeforeHeaders = false;
    private byte[] headerBytes = Constants.dql;
    private byte[] sourceBytes = Constants.dql;
    private long totalLength = 0L;
    private int partIndex = 0;
    private bool dontFoldHeaders = false;
    private bool ignoreInvalidQPEncoding = false;
    private bool enabled = true;
    private string tempFilePath = "";
    /// <summary>
    /// Appended by AddPart and trimmed by SetMaxParts.
    /// </summary>
    private AttributeList parts = new AttributeList();
    private PartInfo bodyInfo = null;
    /// <summary>
    /// Used only when sourceType is 6, where Write reads from it without closing it.
    /// </summary>
    private ByteStream sourceStream = null;
    private ByteStream outputStream = null;
    private ParseListener listener = null;
    private bool requireVersionHeader = false;
    private bool autoJapaneseCharset = false;
    private bool allowMissingBoundary = false;
    private bool sanitizeFilename = false;
    private string alternateCharsetNames = "";
  }

  ////////////////////////////////////////////////////////////////////////
  /// <internalonly/>
  ////////////////////////////////////////////////////////////////////////
  internal sealed class BoundedStream : ByteStream
  {
    internal BoundedStream(ByteStream stream, long offset, long length, bool closeInner)
    {
      inner = stream;
      try
      {
        // A failed or short seek does not throw here; the error is stored and thrown on the first
        // read, so the constructor always succeeds.
        if (stream.SeekTo(offset) != offset)
        {
          error = new System.IO.IOException();
        }
      }
      catch (System.IO.IOException e)
      {
        error = e;
      }

      // -1 means unbounded: reads pass straight through to the inner stream.
      this.remaining = length;
      this.closeInner = closeInner;
    }

    //--------------------------------------------------------------------
    // read
    //--------------------------------------------------------------------
    public override int ReadRange(byte[] buffer, int offset, int count)
    {
      {
        // count is clipped to the space left in buffer, so an oversized request fills the buffer
        // instead of overrunning it.
        if (offset + count > buffer.Length)
        {
          count = buffer.Length - offset;
        }

        int read = 0;
        // Reads one byte at a time and stops at end of data. With 3 bytes left and a request for
        // 10 it returns 3, and the next call returns 0.
        while (read < count)
        {
          {
            int value = ReadSingleByte();
            if (value == -1)
            {
              break;
            }

            buffer[offset++] = (byte)value;
            ++read;
          }
        }

        {
          int result = read;
          return result;
        }
      }
    }

    public override int ReadSingleByte()
    {
      if (error != null)
      {
        throw error;
      }

      // Each byte taken lowers remaining by one; at 0 this returns -1 without touching the inner
      // stream, even if it has more data.
      if (this.remaining == -1L)
      {
        return inner.ReadSingleByte();
      }
      else if (this.remaining > 0L)
      {
        this.remaining--;
        return inner.ReadSingleByte();
      }
      else
      {
        {
          return -1;
        }
      }
    }

    /// <summary>
    /// The inner stream is closed only when the constructor's closeInner was true; Write passes
    /// false for a caller-owned stream.
    /// </summary>
    public override void CloseStream()
    {
      if (closeInner)
      {
        inner.CloseStream();
      }
    }

    private ByteStream inner;
    private long remaining;
    private System.IO.IOException error = null;
    private bool closeInner = true;
  }
}
