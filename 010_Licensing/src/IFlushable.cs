/*
 * One parameterless Flush, which IStorageSession inherits.
 */
namespace Licensing
{
    internal interface IFlushable
    {
        void Flush();
    }
}
