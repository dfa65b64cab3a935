/*
 * IChainable that also hands out a DeferredResolver.
 */
namespace Licensing
{
    internal interface IDeferredSource : IChainable
    {
        DeferredResolver GetResolver();
    }
}
