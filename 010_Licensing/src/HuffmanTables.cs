/*
 * Holds a fixed bit code for each printable character from space to tilde and packs text into
 * bytes with it, or unpacks such bytes back into text. The codes and symbols lists are parallel,
 * so the code at an index belongs to the character at the same index, and the shared HuffmanCodec
 * tree is built from both. InitializeTables fills everything once, triggered by the static
 * initializer of initialized, before any static method reads the lists. EncodeText writes bits
 * most significant first and pads the last byte with 1s, and DecodeText reads them back in the
 * same order.
 */
using System;
using System.Linq;

namespace Licensing
{
    internal sealed class HuffmanTables
    {
        /// <summary>
        /// Index-aligned with symbols; each entry is an array of 0 and 1 values, one per bit.
        /// </summary>
        private static AttributeList codes;
        private static AttributeList symbols;
        /// <summary>
        /// Built once from codes and symbols and used only by DecodeText.
        /// </summary>
        private static HuffmanCodec codec;

        internal static bool InitializeTables()
        {
            // The guard keeps a second call from rebuilding the lists and the codec.
            if (initialized)
                return initialized;
            initialized = true;
            codes = new AttributeList();
            symbols = new AttributeList();
            // One code per symbol in order, 95 in all, matching the 95 characters from space to
            // tilde added below. The longest has 19 bits, and none consists only of 1s, which the
            // padding in EncodeText relies on.
            codes.Add(new byte[] { 0, 1, 0, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0, 1 });
            codes.Add(new byte[] { 0, 1, 0, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 0, 1, 0, 1, 1, 0 });
            codes.Add(new byte[] { 0, 1, 0, 1, 1, 1 });
            codes.Add(new byte[] { 0, 1, 1, 0, 0, 0 });
            codes.Add(new byte[] { 0, 0, 0, 0, 0 });
            codes.Add(new byte[] { 0, 0, 0, 0, 1 });
            codes.Add(new byte[] { 0, 0, 0, 1, 0 });
            codes.Add(new byte[] { 0, 1, 1, 0, 0, 1 });
            codes.Add(new byte[] { 0, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 0, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 0, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 0, 1, 1, 1, 0, 1 });
            codes.Add(new byte[] { 0, 1, 1, 1, 1, 0 });
            codes.Add(new byte[] { 0, 1, 1, 1, 1, 1 });
            codes.Add(new byte[] { 1, 0, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 0, 0, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 0, 0, 0, 0, 1 });
            codes.Add(new byte[] { 1, 0, 1, 1, 1, 0, 1 });
            codes.Add(new byte[] { 1, 0, 1, 1, 1, 1, 0 });
            codes.Add(new byte[] { 1, 0, 1, 1, 1, 1, 1 });
            codes.Add(new byte[] { 1, 1, 0, 0, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 0, 0, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 0, 0, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 0, 0, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 0, 0, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 0, 0, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 0, 0, 1, 1, 0 });
            codes.Add(new byte[] { 1, 1, 0, 0, 1, 1, 1 });
            codes.Add(new byte[] { 1, 1, 0, 1, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 0, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 0, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 0, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 0, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 0, 1, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 0, 1, 1, 1, 0 });
            codes.Add(new byte[] { 1, 1, 0, 1, 1, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 0, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 0, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 0, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 0, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 0, 0, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1 });
            codes.Add(new byte[] { 0, 0, 0, 1, 1 });
            codes.Add(new byte[] { 1, 0, 0, 0, 1, 1 });
            codes.Add(new byte[] { 0, 0, 1, 0, 0 });
            codes.Add(new byte[] { 1, 0, 0, 1, 0, 0 });
            codes.Add(new byte[] { 0, 0, 1, 0, 1 });
            codes.Add(new byte[] { 1, 0, 0, 1, 0, 1 });
            codes.Add(new byte[] { 1, 0, 0, 1, 1, 0 });
            codes.Add(new byte[] { 1, 0, 0, 1, 1, 1 });
            codes.Add(new byte[] { 0, 0, 1, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 0, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 0, 1, 0, 1 });
            codes.Add(new byte[] { 1, 0, 1, 0, 0, 0 });
            codes.Add(new byte[] { 1, 0, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 0, 1, 0, 1, 0 });
            codes.Add(new byte[] { 0, 0, 1, 1, 1 });
            codes.Add(new byte[] { 1, 0, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 0, 1, 1, 0 });
            codes.Add(new byte[] { 1, 0, 1, 1, 0, 0 });
            codes.Add(new byte[] { 0, 1, 0, 0, 0 });
            codes.Add(new byte[] { 0, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 0, 1, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 0, 1, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 0, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 0, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 0, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 0, 1, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1 });
            codes.Add(new byte[] { 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 1 });
            // Characters are added in ascending order, so index n holds the character whose value
            // is 32 + n.
            for (char symbol = ' '; symbol <= '~'; symbol++)
            {
                symbols.Add(symbol);
            }
            // The codec must be built last, because its constructor reads CodeCount, GetCode and
            // GetSymbol, which need both lists filled.
            codec = new HuffmanCodec();
            return initialized;
        }

        public static int CodeCount()
        {
            int count = codes.CountItems();
            return count;
        }

        public static byte[] GetCode(int index)
        {
            byte[] code = (byte[])codes.GetItem(index);
            return code;
        }

        public static char GetSymbol(int index)
        {
            char symbol = (char)symbols.GetItem(index);
            return symbol;
        }

        public static byte[] EncodeText(string text)
        {
            ByteBuffer output = new ByteBuffer();
            int bitCount = 0;
            byte current = 0;
            for (int n = 0; n < text.Length; n++)
            {
                // Characters that are not in the symbol list are skipped without producing any
                // bits.
                int index = symbols.IndexOf(text[n]);
                if (index >= 0)
                {
                    byte[] code = (byte[])codes.GetItem(index);
                    for (int bit = 0; bit < code.Length; bit++)
                    {
                        if (code[bit] == 1)
                        {
                            // Bits fill each byte from the most significant end, and a byte is
                            // written once all eight are set. For example, a 6-bit code followed
                            // by a 5-bit code fills one byte and carries 3 bits into the next.
                            current |= (byte)(1 << (7 - bitCount));
                        }
                        bitCount++;
                        if (bitCount == 8)
                        {
                            output.AppendByte(current);
                            current = 0;
                            bitCount = 0;
                        }
                    }
                }
            }
            // A partial final byte is padded with 1 bits. No code is all 1s, so up to seven 1s
            // never complete a symbol in DecodeText. Several codes begin with seven 1s, so the
            // walk stays inside the tree and the padding is dropped.
            if (bitCount != 0)
            {
                for (int pad = bitCount; pad < 8; pad++)
                {
                    current |= (byte)(1 << (7 - pad));
                }
                output.AppendByte(current);
            }
            byte[] result = output.ToArray();
            return result;
        }

        /// <summary>
        /// Each bit read is appended to the pending bits, and the whole pending sequence is decoded
        /// again. After a symbol is found, collection starts over, so a retry walks at most 19
        /// nodes.
        /// </summary>
        public static string DecodeText(byte[] data)
        {
            TextBuffer output = new TextBuffer();
            ByteBuffer bits = new ByteBuffer();
            for (int n = 0; n < data.Length; n++)
            {
                for (int bit = 0; bit < 8; bit++)
                {
                    if ((data[n] & (1 << (7 - bit))) > 0)
                    {
                        bits.AppendInt(1);
                    }
                    else
                    {
                        bits.AppendInt(0);
                    }
                    bool decoded = codec.Decode(bits.ToArray(), output);
                    if (decoded)
                    {
                        bits = new ByteBuffer();
                    }
                }
            }
            string result = output.M();
            return result;
        }

        public HuffmanTables()
        {
        }

        /// <summary>
        /// Runs InitializeTables on first use of the type. codes, symbols and codec have no
        /// initializers of their own, so the values set inside are not overwritten afterward.
        /// </summary>
        private static bool initialized = InitializeTables();
    }
}
