/*
 * List element that is also an INodeProvider and exposes a ListDescriptor.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface ITypedNodeList : IListElement, INamedElement, INodeProvider
    {
        ListDescriptor GetListDescriptor();
    }
}
