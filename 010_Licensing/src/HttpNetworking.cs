/*
 * Implements HTTP/2 framing and HPACK header coding on top of a FrameLogger, which receives every
 * outgoing byte, error and header report. Http2Connection holds the connection settings, the
 * encoder and decoder HeaderTables, the flow-control windows and the one current Http2Stream.
 * Writes go through that stream; raw frames, errors and headers go back out through the
 * connection's forwarding methods. Each frame subclass builds its own payload, sets its type, and
 * then lets Http2Frame.Serialize add the 9-byte common header; Deserialize goes the other way.
 * Header blocks are decoded against the shared decoder table, so they must be decoded in the order
 * they arrive.
 */
using System;
namespace Licensing
{
    /// <summary>
    /// Sends log lines to a FrameLogger under the category "Kerberos". When it was built without a
    /// logger, every call is dropped without error.
    /// </summary>
    internal sealed class KerberosLogAdapter : LogAdapterBase
    {
        private FrameLogger logger = null;
        public KerberosLogAdapter(object context,object options,FrameLogger frameLogger):base(context,options)
        {
            logger=frameLogger;
        }
        /// <summary>
        /// The category argument is ignored: the level passes through unchanged, the message gets a
        /// "[Kerberos] " prefix, and "Kerberos" is always sent as the category.
        /// </summary>
        public override void WriteLog(int level,string message,string category)
        {
            bool noLogger=logger==null;
            if(!noLogger)
            {
                logger.b(level,"[Kerberos] " + message,"Kerberos");
            }
        }
        /// <summary>
        /// Folds the direction number and the description into one message and always logs it at
        /// level 3.
        /// </summary>
        public override void WriteDirectionLog(int direction,string description)
        {
            bool noLogger=logger==null;
            if(!noLogger)
            {
                logger.b(3,"[Kerberos] Direction: " + direction + ", Description: " + description,"Kerberos");
            }
        }
    }
    /// <summary>
    /// Connection-level state for one HTTP/2 client connection. Only one stream is kept: OpenStream
    /// replaces it, and the send methods act on whichever stream was opened last.
    /// </summary>
    internal sealed class Http2Connection
    {
        public HeaderTable GetEncoderTable()
        {
            HeaderTable table=encoderTable;
            return table;
        }
        public HeaderTable GetDecoderTable()
        {
            HeaderTable table=decoderTable;
            return table;
        }
        public int GetPeerSetting()
        {
            int value=this.logger.mp();
            return value;
        }
        public int GetEnablePush()
        {
            int value=enablePush;
            return value;
        }
        public int GetConnectionWindow()
        {
            int value=connectionWindow;
            return value;
        }
        public int GetInitialWindowSize()
        {
            int value=initialWindowSize;
            return value;
        }
        public int GetMaxFrameSize()
        {
            int value=maxFrameSize;
            return value;
        }
        public string GetHostName()
        {
            string value=hostName;
            return value;
        }
        public void SetHeaderTableSize(int value)
        {
            this.headerTableSize=value;
        }
        public void SetEnablePush(int value)
        {
            enablePush=value;
        }
        public void SetMaxConcurrentStreams(int value)
        {
            maxConcurrentStreams=value;
        }
        public void SetInitialWindowSize(int value)
        {
            initialWindowSize=value;
        }
        public void SetMaxFrameSize(int value)
        {
            maxFrameSize=value;
        }
        public void SetMaxHeaderListSize(int value)
        {
            maxHeaderListSize=value;
        }
        public void SetHostName(string value)
        {
            hostName=value;
        }
        public bool IsPrefaceSent()
        {
            bool value=prefaceSent;
            return value;
        }
        /// <summary>
        /// All I/O leaves through this logger: the preface, serialized frames, forwarded bytes,
        /// errors, header reports and flushes.
        /// </summary>
        private FrameLogger logger=null;
        /// <summary>
        /// Separate tables for headers sent and headers received. Frames reach them through their
        /// owning stream's u() and decode against the decoder table.
        /// </summary>
        private HeaderTable encoderTable=new HeaderTable();
        private HeaderTable decoderTable=new HeaderTable();
        /// <summary>
        /// Null after construction and after every reset, so OpenStream must run before SendData,
        /// EndStream or WriteStreamData; otherwise those methods dereference null.
        /// </summary>
        private Http2Stream stream=null;
        private bool prefaceSent=false;
        /// <summary>
        /// Starts at 1 and grows by 2, so streams get the odd ids 1, 3, 5 and so on.
        /// </summary>
        private int nextStreamId=1;
        /// <summary>
        /// The -1 starting values are replaced by ResetSettings in the constructor, so a
        /// constructed connection never exposes -1.
        /// </summary>
        private int headerTableSize=-1;
        private int enablePush=-1;
        private int maxConcurrentStreams=-1;
        private int connectionWindow=-1;
        private int initialWindowSize=-1;
        private int maxFrameSize=-1;
        private int maxHeaderListSize=-1;
        /// <summary>
        /// Public counters that other code adjusts directly. Both start at 65535, and SendPreface
        /// raises receiveWindow.
        /// </summary>
        public int receiveWindow=65535;
        public int sendWindow=65535;
        private string hostName="";
        /// <summary>
        /// ResetSettings runs here, so the tables and defaults are in place before any send.
        /// </summary>
        internal Http2Connection(FrameLogger frameLogger)
        {
            this.logger=frameLogger;
            ResetSettings();
        }
        /// <summary>
        /// Returns every setting, the stream id counter and both windows to their defaults. It also
        /// drops the current stream and calls M() on both header tables, so a connection can be
        /// reused only after SendPreface runs again.
        /// </summary>
        public void ResetSettings()
        {
            stream=null;
            encoderTable.M();
            decoderTable.M();
            this.headerTableSize=4096;
            enablePush=0;
            maxConcurrentStreams=100;
            connectionWindow=65535;
            initialWindowSize=65535;
            maxFrameSize=16384;
            maxHeaderListSize=32768;
            prefaceSent=false;
            nextStreamId=1;
            receiveWindow=65535;
            sendWindow=65535;
        }
        /// <summary>
        /// Sends the fixed client preface string, then a SETTINGS frame, then a WINDOW_UPDATE
        /// frame, in that order, and marks the preface as sent.
        /// </summary>
        public void SendPreface()
        {
            this.logger.X("PRI * HTTP/2.0\r\n\r\nSM\r\n\r\n");
            SettingsFrame settings=new SettingsFrame();
            settings.SetMaxConcurrentValue(maxConcurrentStreams);
            // The SETTINGS frame carries only two entries, max concurrent streams (id 3) and
            // initial window (id 4). The window entry takes connectionWindow, not
            // initialWindowSize, and every other entry stays -1 and is not serialized.
            settings.SetInitialWindowValue(connectionWindow);
            WriteFrame(settings.Serialize());
            WindowUpdateFrame windowUpdate=new WindowUpdateFrame();
            // The stream id is left at 0, so this increment applies to the whole connection. With
            // defaults it is 65535.
            windowUpdate.SetIncrement(connectionWindow);
            WriteFrame(windowUpdate.Serialize());
            // With defaults the window goes from 65535 to 131070, matching the increment just
            // sent.
            receiveWindow+=connectionWindow;
            prefaceSent=true;
        }
        /// <summary>
        /// Builds a fresh stream bound to this connection and gives it the next odd id before
        /// passing it the headers. The counter then moves on, so a second call uses id 3.
        /// </summary>
        public void OpenStream(AttributeList headers,bool endStream)
        {
            stream=new Http2Stream(this);
            stream.o(nextStreamId);
            stream.r(headers,endStream);
            nextStreamId+=2;
        }
        /// <summary>
        /// Data is passed on only while the current stream's u() is not null; otherwise the call
        /// does nothing.
        /// </summary>
        public void SendData(byte[] buffer,int offset,int count,bool endStream)
        {
            bool closed=stream.u()==null;
            if(!closed)
            {
                stream.q(buffer,offset,count,endStream);
            }
        }
        public void EndStream()
        {
            bool closed=stream.u()==null;
            if(!closed)
            {
                stream.q();
            }
        }
        public void Reset()
        {
            ResetSettings();
        }
        public void Flush()
        {
            this.logger.bH();
        }
        public void WriteStreamData(byte[] buffer,int count,bool endStream)
        {
            bool closed=stream.u()==null;
            if(!closed)
            {
                stream.o(buffer,count,endStream);
            }
        }
        /// <summary>
        /// Writes the frame bytes as given; serialization must already be complete.
        /// </summary>
        public void WriteFrame(byte[] frame)
        {
            this.logger.o(frame);
        }
        public void ForwardBytes(byte[] buffer,int offset,int count,int streamId)
        {
            this.logger.l(buffer,offset,count,streamId);
        }
        public void RaiseError(int errorCode,object detail)
        {
            this.logger.s(errorCode,detail);
        }
        public void SendHeaderPair(string name,string value)
        {
            this.logger.C(name,value);
        }
        public void ReportHeader(string name,string value)
        {
            this.logger.l(name,value);
        }
    }
    /// <summary>
    /// A single mutable switch, false until set.
    /// </summary>
    internal sealed class ConnectionFlags
    {
        public bool IsEnabled=false;
        public ConnectionFlags()
        {
        }
    }
    /// <summary>
    /// Base HTTP/2 frame: a 24-bit payload length, a type byte, a flags byte, a 32-bit stream id,
    /// then the payload. Subclasses set the type and payload and then call Serialize here.
    /// </summary>
    internal class Http2Frame
    {
        public int GetPayloadLength()
        {
            int value=payloadLength;
            return value;
        }
        public int GetFlags()
        {
            int value=flags;
            return value;
        }
        public int GetStreamId()
        {
            int value=streamId;
            return value;
        }
        public byte[] GetPayload()
        {
            byte[] value=payload;
            return value;
        }
        public void SetType(int value)
        {
            type=value;
        }
        public void SetFlags(int value)
        {
            flags=value;
        }
        public void SetStreamId(int value)
        {
            streamId=value;
        }
        public void SetPayload(byte[] value)
        {
            payload=value;
        }
        /// <summary>
        /// The length is taken from the current payload, not from payloadLength, so a frame built
        /// for sending needs no length setter.
        /// </summary>
        public virtual byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            // Writes a three-byte placeholder that is overwritten below, once the payload has been
            // written.
            buffer.WriteUInt24(0);
            buffer.AppendByte((byte)type);
            buffer.AppendByte((byte)flags);
            buffer.WriteUInt32(streamId);
            byte[] result;
            bool noPayload=payload==null;
            if(!noPayload)
            {
                buffer.WriteBytes(payload);
            }
            // A null payload yields length 0. A 6-byte payload gives 00 00 06 and a 15-byte frame.
            buffer.SetInt24At(0,payload==null?0:payload.Length);
            result=buffer.ToArray();
            return result;
        }
        /// <summary>
        /// Expects the data to start at a frame header. It reads exactly the declared number of
        /// payload bytes, so trailing bytes are left unread.
        /// </summary>
        public virtual void Deserialize(byte[] data)
        {
            PacketBuffer buffer=new PacketBuffer(data);
            payloadLength=buffer.ReadInt24();
            // The & 255 keeps type and flags in the range 0–255 whatever sign ReadByte gives.
            type=buffer.ReadByte()&255;
            flags=buffer.ReadByte()&255;
            streamId=buffer.ReadInt32();
            payload=buffer.ReadExactBytes(payloadLength);
        }
        /// <summary>
        /// Set only by Deserialize; Serialize ignores it.
        /// </summary>
        private int payloadLength=0;
        private int type=0;
        private int flags=0;
        private int streamId=0;
        private byte[] payload=null;
    }
    /// <summary>
    /// DATA frame (type 0) with optional padding flagged by bit 8.
    /// </summary>
    internal sealed class DataFrame:Http2Frame
    {
        /// <summary>
        /// Copies length bytes from source starting at offset. A length of zero or less yields an
        /// empty array, not null.
        /// </summary>
        public void SetData(byte[] source,int offset,int length)
        {
            data=new byte[length];
            bool empty=length<=0;
            if(!empty)
            {
                ArrayUtilities.CopyBytes(source,offset,data,0,length);
            }
        }
        /// <summary>
        /// Hides the base payload getter: on a DataFrame, GetPayload() returns the pad length, and
        /// base.GetPayload() is needed for the raw bytes.
        /// </summary>
        public new int GetPayload()
        {
            int value=padLength;
            return value;
        }
        public byte[] GetData()
        {
            byte[] value=data;
            return value;
        }
        public bool HasEndStream()
        {
            bool value=(GetFlags()&1)==1;
            return value;
        }
        public void SetEndStream()
        {
            SetFlags(GetFlags()|1);
        }
        /// <summary>
        /// Payload layout is pad-length byte, data, then that many zero bytes. For example, 5 data
        /// bytes with pad 2 give 1+5+2 = 8 payload bytes and the flag 8 is set. With no padding,
        /// only the data is written.
        /// </summary>
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            byte[] result;
            bool unpadded=padLength<=0;
            if(!unpadded)
            {
                buffer.AppendByte((byte)padLength);
                SetFlags(GetFlags()|8);
            }
            buffer.WriteBytes(data);
            unpadded=padLength<=0;
            if(!unpadded)
            {
                buffer.WriteBytes(new byte[padLength]);
            }
            SetType(0);
            SetPayload(buffer.ToArray());
            result=base.Serialize();
            return result;
        }
        /// <summary>
        /// Parses the common header first, then re-reads the raw payload. Data length starts as the
        /// whole payload length and loses the pad byte and the padding when flag 8 is set.
        /// </summary>
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(base.GetPayload());
            int dataLength=GetPayloadLength();
            bool check=!((GetFlags()&8)==8);
            if(!check)
            {
                padLength=buffer.ReadByte()&255;
                // For example, with payload 20 and pad 4, the data length is 20-1-4 = 15.
                dataLength=dataLength-1-padLength;
                // GetPayload() here is the pad length. Unless it is below the whole payload
                // length, a protocol error with code 1 is thrown.
                check=GetPayload()<GetPayloadLength();
                if(!check)
                {
                    throw new Http2Exception(1,"PROTOCOL_ERROR: Receive Data Frame with PadLength " + GetPayload() + " more than dataLen " + dataLength + ".");
                }
            }
            data=buffer.ReadExactBytes(dataLength);
        }
        private int padLength=0;
        private byte[] data=null;
    }
    /// <summary>
    /// HEADERS frame (type 1), and also the home of the HPACK integer, string and header-block
    /// coding that the PUSH_PROMISE and CONTINUATION frames reuse.
    /// </summary>
    internal sealed class HeadersFrame:Http2Frame
    {
        public void SetUseHuffman(bool value)
        {
            useHuffman=value;
        }
        public AttributeList GetHeaderList()
        {
            AttributeList value=headerList;
            return value;
        }
        /// <summary>
        /// Hides the base stream id getter: it reports whether flag bit 1 is set.
        /// </summary>
        public new bool GetStreamId()
        {
            bool value=(GetFlags()&1)==1;
            return value;
        }
        public bool HasEndHeaders()
        {
            bool value=(GetFlags()&4)==4;
            return value;
        }
        /// <summary>
        /// Hides the base length getter: it reports whether flag bit 32 is set. Serialize and
        /// Deserialize use it to decide whether dependency and weight are present, and they use
        /// base.GetPayloadLength() when they need the length.
        /// </summary>
        public new bool GetPayloadLength()
        {
            bool value=(GetFlags()&32)==32;
            return value;
        }
        public void SetEndStream()
        {
            SetFlags(GetFlags()|1);
        }
        public void SetEndHeaders()
        {
            SetFlags(GetFlags()|4);
        }
        private bool useHuffman=true;
        private int padLength=0;
        private int weight=0;
        private int streamDependency=0;
        private AttributeList headerList=new AttributeList();
        private Http2Stream stream=null;
        public HeadersFrame(Http2Stream owner)
        {
            this.stream=owner;
        }
        /// <summary>
        /// Returns true as soon as StringUtil.qh matches the name against an entry of
        /// connectionHeaders, and false after the whole list.
        /// </summary>
        public static bool IsConnectionHeader(string name)
        {
            int index=0;
            for(;index<connectionHeaders.Length;index++)
            {
                bool matches=StringUtil.qh(name,connectionHeaders[index]);
                if(matches)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Payload is an optional pad byte, an optional 4-byte dependency plus a weight byte, the
        /// encoded header block, and then zero padding. The priority part is written only when flag
        /// 32 is already set.
        /// </summary>
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            byte[] result;
            bool skip=padLength<=0;
            if(!skip)
            {
                buffer.WriteByte(padLength);
                SetFlags(GetFlags()|8);
            }
            skip=!GetPayloadLength();
            if(!skip)
            {
                buffer.WriteUInt32(streamDependency);
                buffer.WriteByte(this.weight);
            }
            // The header list comes from the owning stream's eaa, and the table is the
            // connection's encoder table. The connection's host-name string is passed as the
            // comma-separated list of names to mark never-index.
            buffer.WriteBytes(EncodeHeaders(useHuffman,this.stream.eaa,this.stream.u().GetEncoderTable(),this.stream.u().GetHostName()));
            skip=padLength<=0;
            if(!skip)
            {
                buffer.WriteBytes(new byte[padLength]);
            }
            SetType(1);
            SetPayload(buffer.ToArray());
            result=base.Serialize();
            return result;
        }
        /// <summary>
        /// The padding must be shorter than the whole payload, or error code 1 is thrown. The
        /// dependency and weight are read only when flag 32 is set.
        /// </summary>
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            byte[] block;
            bool check=!((GetFlags()&8)==8);
            if(!check)
            {
                padLength=buffer.ReadByte()&255;
                check=padLength<base.GetPayloadLength();
                if(!check)
                {
                    throw new Http2Exception(1,"PROTOCOL_ERROR: Received HeadersFrame has padLength greater than dataLength");
                }
            }
            check=!GetPayloadLength();
            if(!check)
            {
                streamDependency=buffer.ReadInt32();
                this.weight=buffer.ReadByte()&255;
            }
            block=buffer.ReadRemaining();
            // The trailing padding is excluded from decoding. With pad 3 and 20 remaining bytes,
            // only the first 17 are decoded.
            headerList=DecodeHeaders(block,0,block.Length-padLength,this.stream.u().GetDecoderTable());
        }
        /// <summary>
        /// HPACK prefix integer. The first byte holds only the value bits, and callers OR in the
        /// pattern bits afterward. For example, 10 with a 5-bit prefix fits in one byte as 10. For
        /// 1337 with a 5-bit prefix, the first byte is 31 and the remainder 1306 follows in 7-bit
        /// groups, low group first: 154 (26 plus the continue bit), then 10.
        /// </summary>
        public static byte[] EncodeInteger(int value,int prefixBits)
        {
            ByteWriter writer=new ByteWriter();
            int maxPrefix=(1<<prefixBits)-1;
            byte[] result;
            bool fits=value>=maxPrefix;
            if(!fits)
            {
                writer.i((byte)(value&255));
            }
            else
            {
                writer.i((byte)(maxPrefix&255));
                value-=maxPrefix;
                // Every byte except the last carries the 128 continue bit, and the last byte holds
                // what is left below 128.
                for(;value>=128;)
                {
                    {
                        writer.i((byte)(value%128+128&255));
                        value/=128;
                    }
                }
                writer.i((byte)(value&255));
            }
            result=writer.r();
            return result;
        }
        /// <summary>
        /// Reverses EncodeInteger. The first byte is masked to the prefix bits; if the result is
        /// below the maximum it is the whole value, otherwise 7-bit groups are added with
        /// increasing shifts until a byte without bit 128 appears.
        /// </summary>
        public static int DecodeInteger(PacketBuffer buffer,int prefixBits)
        {
            int maxPrefix=(1<<prefixBits)-1;
            int value=buffer.ReadByte()&255&maxPrefix;
            int shift,next,result;
            bool small=value>=maxPrefix;
            if(!small)
            {
                result=value;
            }
            else
            {
                shift=0;
                do
                {
                    {
                        next=buffer.ReadByte()&255;
                        // Decoding 31, 154, 10 gives 31 + 26·1 + 10·128 = 1337.
                        value+=(next&127)*(1<<shift);
                        shift+=7;
                    }
                }
                while((next&128)==128);
                result=value;
            }
            return result;
        }
        /// <summary>
        /// Produces one HPACK representation per header, in list order. The first choice is an
        /// indexed field; next comes a literal that reuses a table name index; last comes a literal
        /// with a full name. Each literal is followed by its value string.
        /// </summary>
        public static byte[] EncodeHeaders(bool useHuffman,AttributeList headers,HeaderTable table,string neverIndexedNames)
        {
            // An empty list string gives no sensitive names, so every literal uses the 0x40
            // pattern.
            string[] sensitiveNames=neverIndexedNames.Length>0?StringUtil.Y(neverIndexedNames,",",true):new string[0];
            PacketBuffer output=new PacketBuffer();
            int index=0;
            for(;index<headers.CountItems();index++)
            {
                bool neverIndex=false;
                // The name is lowercased before matching and table lookup, so lookups and output
                // always see lowercase names.
                string name=((HeaderField)headers.GetItem(index)).o().ToLower();
                string value=((HeaderField)headers.GetItem(index)).r();
                int nameIndex=0;
                for(;nameIndex<sensitiveNames.Length;nameIndex++)
                {
                    bool matches=StringUtil.qh(name,sensitiveNames[nameIndex]);
                    if(matches)
                    {
                        neverIndex=true;
                        break;
                    }
                }
                // A result other than -1 from table.q is written as a 7-bit index with the top bit
                // set, and no value follows.
                int tableIndex=table.q(new HeaderField(name,value));
                bool notFound=tableIndex==-1;
                if(!notFound)
                {
                    byte[] prefix=EncodeInteger(tableIndex,7);
                    // For example, index 2 becomes the single byte 0x82.
                    prefix[0]|=128;
                    output.WriteBytes(prefix);
                }
                else
                {
                    // A result other than -1 from table.T is used as a name index for a literal
                    // field.
                    tableIndex=table.T(name);
                    notFound=tableIndex==-1;
                    if(!notFound)
                    {
                        byte[] prefix=null;
                        notFound=!neverIndex;
                        if(!notFound)
                        {
                            // Never-index names get a 4-bit index with pattern bits 0000. The &=
                            // 15 clears any bits above the prefix.
                            prefix=EncodeInteger(tableIndex,4);
                            prefix[0]&=15;
                        }
                        else
                        {
                            // Other names get a 6-bit index under pattern 0x40, the form
                            // DecodeHeaders passes to table.h.
                            prefix=EncodeInteger(tableIndex,6);
                            prefix[0]|=64;
                        }
                        output.WriteBytes(prefix);
                    }
                    else
                    {
                        // When there is no name index, a lone 0x00 or 0x40 byte marks the literal
                        // name that follows; DecodeHeaders recognizes exactly these first-byte
                        // values.
                        notFound=!neverIndex;
                        if(!notFound)
                        {
                            output.AppendByte((byte)0);
                        }
                        else
                        {
                            output.AppendByte((byte)64);
                        }
                        // With Huffman, the length counts encoded bytes and the top bit is set.
                        // Without it, the length is the character count and the bytes come from
                        // StringUtil.js.
                        notFound=!useHuffman;
                        if(!notFound)
                        {
                            byte[] encoded=HuffmanTables.EncodeText(name);
                            int encodedLength=encoded.Length;
                            byte[] lengthBytes=EncodeInteger(encodedLength,7);
                            lengthBytes[0]|=128;
                            output.WriteBytes(lengthBytes);
                            output.WriteSegment(encoded,0,encodedLength);
                        }
                        else
                        {
                            byte[] lengthBytes=EncodeInteger(name.Length,7);
                            output.WriteBytes(lengthBytes);
                            output.WriteBytes(StringUtil.js(name));
                        }
                    }
                    // The value string uses the same Huffman-or-raw choice as the name.
                    notFound=!useHuffman;
                    if(!notFound)
                    {
                        byte[] encoded=HuffmanTables.EncodeText(value);
                        int encodedLength=encoded.Length;
                        byte[] lengthBytes=EncodeInteger(encodedLength,7);
                        lengthBytes[0]|=128;
                        output.WriteBytes(lengthBytes);
                        output.WriteSegment(encoded,0,encodedLength);
                    }
                    else
                    {
                        byte[] lengthBytes=EncodeInteger(value.Length,7);
                        output.WriteBytes(lengthBytes);
                        output.WriteBytes(StringUtil.js(value));
                    }
                    // Only headers not marked never-index reach table.h, which mirrors the table.h
                    // call DecodeHeaders makes for 0x40-pattern fields.
                    notFound=neverIndex;
                    if(!notFound)
                    {
                        table.h(62,name,value);
                    }
                }
            }
            byte[] result=output.ToArray();
            return result;
        }
        /// <summary>
        /// The Huffman bit comes from the byte at the current position, which DecodeInteger then
        /// reads as the first length byte; the 7-bit prefix masks that bit off.
        /// </summary>
        private static string ReadString(PacketBuffer buffer)
        {
            int first=buffer.GetByte(buffer.GetPosition());
            bool huffman=(first&128)==128;
            int length=DecodeInteger(buffer,7);
            string text;
            bool plain=!huffman;
            if(!plain)
            {
                text=HuffmanTables.DecodeText(buffer.ReadExactBytes(length));
            }
            else
            {
                text=StringUtil.jc(buffer.ReadExactBytes(length));
            }
            return text;
        }
        /// <summary>
        /// Decodes representations until the position plus offset reaches limit. Each
        /// representation adds one HeaderField, except size updates, which add nothing.
        /// </summary>
        public static AttributeList DecodeHeaders(byte[] block,int offset,int limit,HeaderTable table)
        {
            AttributeList list=new AttributeList();
            PacketBuffer buffer=new PacketBuffer(block);
            // The loop runs on position alone, so limit must not exceed the block length, or reads
            // would run past the end.
            for(;buffer.GetPosition()+offset<limit;)
            {
                {
                    int index=0;
                    string name="";
                    string value="";
                    int first=buffer.GetByte(buffer.GetPosition());
                    bool check=!((first&128)==128);
                    // Top bit set: an indexed field whose name and value both come from table.Y.
                    if(!check)
                    {
                        index=DecodeInteger(buffer,7);
                        name=table.Y(index).o();
                        value=table.Y(index).r();
                    }
                    else
                    {
                        check=!((first&64)==64);
                        if(!check)
                        {
                            // A first byte of exactly 0x40 means a literal name follows. Any other
                            // 01xxxxxx byte carries a 6-bit name index.
                            check=first==64;
                            if(!check)
                            {
                                index=DecodeInteger(buffer,6);
                                name=table.Y(index).o();
                            }
                            else
                            {
                                // Skips the pattern byte, which carries no index.
                                buffer.ReadByte();
                                name=ReadString(buffer);
                            }
                            value=ReadString(buffer);
                            // Only this 0x40 form calls table.h while decoding, as with the
                            // encoder's incremental literals.
                            table.h(62,name,value);
                        }
                        else
                        {
                            check=!((first&32)==32);
                            if(!check)
                            {
                                // Pattern 001xxxxx: the 5-bit value is read and discarded, and no
                                // header is added for it.
                                DecodeInteger(buffer,5);
                                continue;
                            }
                            check=!((first&16)==16);
                            if(!check)
                            {
                                // Patterns 0001xxxx and 0000xxxx both decode a name and a value. A
                                // first byte of exactly 16 or 0 means a literal name follows;
                                // otherwise a 4-bit name index is used. Neither pattern touches
                                // the table.
                                check=first==16;
                                if(!check)
                                {
                                    index=DecodeInteger(buffer,4);
                                    name=table.Y(index).o();
                                }
                                else
                                {
                                    buffer.ReadByte();
                                    name=ReadString(buffer);
                                }
                                value=ReadString(buffer);
                            }
                            else
                            {
                                check=!((first&15)==first);
                                if(!check)
                                {
                                    check=first==0;
                                    if(!check)
                                    {
                                        index=DecodeInteger(buffer,4);
                                        name=table.Y(index).o();
                                    }
                                    else
                                    {
                                        buffer.ReadByte();
                                        name=ReadString(buffer);
                                    }
                                    value=ReadString(buffer);
                                }
                            }
                        }
                    }
                    // Indexed, 0x40, 0001 and 0000 representations all arrive here, in block
                    // order.
                    list.Add(new HeaderField(name,value));
                }
            }
            AttributeList result=list;
            return result;
        }
        /// <summary>
        /// Names checked by IsConnectionHeader.
        /// </summary>
        private static string[] connectionHeaders=new string[] {"connection","keep-alive","proxy-connection","te","transfer-encoding","upgrade"};
    }
    /// <summary>
    /// PRIORITY frame (type 2): a 4-byte dependency followed by one weight byte, 5 bytes in all.
    /// </summary>
    internal sealed class PriorityFrame:Http2Frame
    {
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteUInt32(streamDependency);
            buffer.AppendByte((byte)this.weight);
            SetType(2);
            SetPayload(buffer.ToArray());
            byte[] result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            streamDependency=buffer.ReadInt32();
            this.weight=buffer.ReadByte()&255;
        }
        private int streamDependency=0;
        private int weight=0;
    }
    /// <summary>
    /// RST_STREAM frame (type 3), whose payload is the 4-byte error code alone.
    /// </summary>
    internal sealed class RstStreamFrame:Http2Frame
    {
        public void SetErrorCode(int value)
        {
            errorCode=value;
        }
        public int GetErrorCode()
        {
            int value=errorCode;
            return value;
        }
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteUInt32(errorCode);
            SetType(3);
            SetPayload(buffer.ToArray());
            byte[] result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            errorCode=buffer.ReadInt32();
        }
        private int errorCode=0;
    }
    /// <summary>
    /// SETTINGS frame (type 4). A field left at -1 is treated as absent.
    /// </summary>
    internal sealed class SettingsFrame:Http2Frame
    {
        public int GetHeaderTableSize()
        {
            int value=headerTableSize;
            return value;
        }
        public int GetEnablePush()
        {
            int value=enablePush;
            return value;
        }
        public int GetMaxConcurrentStreams()
        {
            int value=maxConcurrentStreams;
            return value;
        }
        public int GetInitialWindowSize()
        {
            int value=initialWindowSize;
            return value;
        }
        /// <summary>
        /// Hides the base stream id getter and returns the parsed id-5 value.
        /// </summary>
        public new int GetStreamId()
        {
            int value=maxFrameSize;
            return value;
        }
        public int GetMaxHeaderListSize()
        {
            int value=maxHeaderListSize;
            return value;
        }
        public void SetMaxConcurrentValue(int value)
        {
            maxConcurrentStreams=value;
        }
        public void SetInitialWindowValue(int value)
        {
            initialWindowSize=value;
        }
        /// <summary>
        /// Hides the base flags getter: it reports bit 1, the acknowledgment flag. SetAckFlag goes
        /// through base.GetFlags to get the integer.
        /// </summary>
        public new bool GetFlags()
        {
            bool value=(base.GetFlags()&1)==1;
            return value;
        }
        public void SetAckFlag()
        {
            SetFlags(base.GetFlags()|1);
        }
        /// <summary>
        /// Each present field becomes a 2-byte id and a 4-byte value, in id order 1 to 6. The
        /// preface frame has two present fields, so its payload is 12 bytes.
        /// </summary>
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            byte[] result;
            bool unset=headerTableSize==-1;
            if(!unset)
            {
                buffer.WriteUInt16(1);
                buffer.WriteUInt32(headerTableSize);
            }
            unset=enablePush==-1;
            if(!unset)
            {
                buffer.WriteUInt16(2);
                buffer.WriteUInt32(enablePush);
            }
            unset=maxConcurrentStreams==-1;
            if(!unset)
            {
                buffer.WriteUInt16(3);
                buffer.WriteUInt32(maxConcurrentStreams);
            }
            unset=initialWindowSize==-1;
            if(!unset)
            {
                buffer.WriteUInt16(4);
                buffer.WriteUInt32(initialWindowSize);
            }
            unset=maxFrameSize==-1;
            if(!unset)
            {
                buffer.WriteUInt16(5);
                buffer.WriteUInt32(maxFrameSize);
            }
            unset=maxHeaderListSize==-1;
            if(!unset)
            {
                buffer.WriteUInt16(6);
                buffer.WriteUInt32(maxHeaderListSize);
            }
            SetType(4);
            SetPayload(buffer.ToArray());
            result=base.Serialize();
            return result;
        }
        /// <summary>
        /// Reads 6-byte entries until the payload is used up. Fields whose ids do not appear stay
        /// at -1.
        /// </summary>
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            for(;buffer.GetRemaining()>0;)
            {
                int identifier=buffer.ReadInt16();
                int setting=identifier;
                switch(setting)
                {
                case 1:
                    headerTableSize=buffer.ReadInt32();
                    break;
                case 2:
                    enablePush=buffer.ReadInt32();
                    break;
                case 3:
                    maxConcurrentStreams=buffer.ReadInt32();
                    break;
                case 4:
                    initialWindowSize=buffer.ReadInt32();
                    break;
                case 5:
                    maxFrameSize=buffer.ReadInt32();
                    break;
                case 6:
                    maxHeaderListSize=buffer.ReadInt32();
                    break;
                // An unknown id still consumes its 4-byte value, so the entries after it stay
                // aligned.
                default:
                    buffer.ReadInt32();
                    break;
                }
            }
        }
        private int headerTableSize=-1;
        private int enablePush=-1;
        private int maxConcurrentStreams=-1;
        private int initialWindowSize=-1;
        private int maxFrameSize=-1;
        private int maxHeaderListSize=-1;
    }
    /// <summary>
    /// PUSH_PROMISE frame (type 5). Its header block is decoded against the owning stream's decoder
    /// table.
    /// </summary>
    internal sealed class PushPromiseFrame:Http2Frame
    {
        public new AttributeList GetPayload()
        {
            AttributeList value=headerList;
            return value;
        }
        public bool HasEndHeaders()
        {
            bool value=(GetFlags()&4)==4;
            return value;
        }
        private int padLength=0;
        private int promisedStreamId=0;
        private byte[] headerBlock=null;
        private AttributeList headerList=new AttributeList();
        private Http2Stream stream=null;
        public PushPromiseFrame(Http2Stream owner)
        {
            stream=owner;
        }
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            byte[] result;
            bool unpadded=this.padLength<=0;
            if(!unpadded)
            {
                buffer.WriteByte(this.padLength);
                SetFlags(GetFlags()|8);
            }
            buffer.WriteUInt32(this.promisedStreamId);
            buffer.WriteBytes(headerBlock);
            unpadded=this.padLength<=0;
            if(!unpadded)
            {
                buffer.WriteBytes(new byte[this.padLength]);
            }
            SetType(5);
            SetPayload(buffer.ToArray());
            result=base.Serialize();
            return result;
        }
        /// <summary>
        /// For example, payload 30 with pad 5 leaves 30-1-5 = 24 bytes: 4 bytes of promised stream
        /// id and 20 bytes of header block.
        /// </summary>
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(base.GetPayload());
            int dataLength=GetPayloadLength();
            bool unpadded=!((GetFlags()&8)==8);
            if(!unpadded)
            {
                this.padLength=buffer.ReadByte()&255;
                dataLength=dataLength-1-this.padLength;
            }
            // Fewer than 4 bytes after the padding leaves no room for the promised id, so error
            // code 1 is thrown.
            bool tooShort=dataLength<4;
            if(tooShort)
            {
                throw new Http2Exception(1,"PROTOCOL_ERROR: Received PushPromiseFrame has padLength greater than dataLength");
            }
            this.promisedStreamId=buffer.ReadInt32();
            headerBlock=buffer.ReadExactBytes(dataLength-4);
            // Decoding here uses the shared decoder table, so it must happen in the order the
            // frames arrive.
            headerList=HeadersFrame.DecodeHeaders(headerBlock,0,headerBlock.Length,stream.u().GetDecoderTable());
        }
    }
    /// <summary>
    /// PING frame (type 6). The opaque bytes go out as given with no length check, and Deserialize
    /// keeps every remaining payload byte.
    /// </summary>
    internal sealed class PingFrame:Http2Frame
    {
        public void SetOpaqueData(byte[] value)
        {
            opaqueData=value;
        }
        public byte[] GetOpaqueData()
        {
            byte[] value=opaqueData;
            return value;
        }
        public bool HasAck()
        {
            bool value=(GetFlags()&1)==1;
            return value;
        }
        public void SetAck()
        {
            SetFlags(GetFlags()|1);
        }
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteBytes(opaqueData);
            SetType(6);
            SetPayload(buffer.ToArray());
            byte[] result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            opaqueData=buffer.ReadRemaining();
        }
        private byte[] opaqueData=null;
    }
    /// <summary>
    /// GOAWAY frame (type 7): last stream id and error code as 4 bytes each, then optional debug
    /// data.
    /// </summary>
    internal sealed class GoAwayFrame:Http2Frame
    {
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteUInt32(this.lastStreamId);
            buffer.WriteUInt32(errorCode);
            byte[] result;
            bool noDebugData=debugData==null;
            if(!noDebugData)
            {
                buffer.WriteBytes(debugData);
            }
            SetType(7);
            SetPayload(buffer.ToArray());
            result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            this.lastStreamId=buffer.ReadInt32();
            errorCode=buffer.ReadInt32();
            // Debug data stays null when the payload has nothing after the 8 fixed bytes.
            bool noDebugData=buffer.GetRemaining()<=0;
            if(!noDebugData)
            {
                debugData=buffer.ReadRemaining();
            }
        }
        private int lastStreamId=0;
        private int errorCode=0;
        private byte[] debugData=null;
    }
    /// <summary>
    /// WINDOW_UPDATE frame (type 8), whose payload is the 4-byte increment alone.
    /// </summary>
    internal sealed class WindowUpdateFrame:Http2Frame
    {
        public void SetIncrement(int value)
        {
            increment=value;
        }
        public int GetIncrement()
        {
            int value=increment;
            return value;
        }
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteUInt32(increment);
            SetType(8);
            SetPayload(buffer.ToArray());
            byte[] result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            increment=buffer.ReadInt32();
        }
        private int increment=0;
    }
    /// <summary>
    /// CONTINUATION frame (type 9): the whole payload is a header block with no padding.
    /// </summary>
    internal sealed class ContinuationFrame:Http2Frame
    {
        public AttributeList GetHeaderList()
        {
            AttributeList value=this.headerList;
            return value;
        }
        public bool HasEndHeaders()
        {
            bool value=(GetFlags()&4)==4;
            return value;
        }
        private byte[] headerBlock=null;
        private AttributeList headerList=new AttributeList();
        private Http2Stream stream=null;
        public ContinuationFrame(Http2Stream owner)
        {
            stream=owner;
        }
        public override byte[] Serialize()
        {
            PacketBuffer buffer=new PacketBuffer();
            buffer.WriteBytes(headerBlock);
            SetType(9);
            SetPayload(buffer.ToArray());
            byte[] result=base.Serialize();
            return result;
        }
        public override void Deserialize(byte[] frame)
        {
            base.Deserialize(frame);
            PacketBuffer buffer=new PacketBuffer(GetPayload());
            headerBlock=buffer.ReadRemaining();
            // Limit is the full payload length, so every byte of the block is decoded against the
            // shared decoder table.
            this.headerList=HeadersFrame.DecodeHeaders(headerBlock,0,GetPayloadLength(),stream.u().GetDecoderTable());
        }
    }
}
