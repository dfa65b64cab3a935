/*
 * Char-array counterpart of IByteWriter.Write, taking a buffer, an offset and a count.
 */
namespace Licensing
{
    internal interface ICharWriter
    {
        void Write(char[] buffer, int offset, int count);
    }
}
