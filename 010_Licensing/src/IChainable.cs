/*
 * Next takes a name and returns another IChainable. Lookup returns a TypeBinding for a name and an
 * index.
 */
namespace Licensing
{
    internal interface IChainable
    {
        IChainable Next(string name);
        TypeBinding Lookup(string name, int index);
    }
}
