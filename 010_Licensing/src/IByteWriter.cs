/*
 * Has the same Write signature as IBlockWriter but is a separate type, so an implementation must
 * declare each interface on its own.
 */
namespace Licensing
{
    internal interface IByteWriter
    {
        void Write(byte[] buffer, int offset, int count);
    }
}
