/*
 * Returns an IKeyComparer for an ITransport, with a second overload that also takes a
 * TransportMode.
 */
namespace Licensing
{
    internal interface IComparerProvider
    {
        IKeyComparer GetComparer(ITransport transport);
        IKeyComparer GetComparer(ITransport transport, TransportMode mode);
    }
}
