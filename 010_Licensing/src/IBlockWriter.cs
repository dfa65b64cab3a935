/*
 * One method that writes count bytes of a buffer, starting at offset.
 */
namespace Licensing
{
    internal interface IBlockWriter
    {
        void WriteBlock(byte[] buffer, int offset, int count);
    }
}
