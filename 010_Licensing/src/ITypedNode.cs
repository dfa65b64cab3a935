/*
 * Typed element that is also an INodeProvider and exposes a TypeDescriptor.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface ITypedNode : ITypedElement, INamedElement, INodeProvider
    {
        TypeDescriptor GetTypeDescriptor();
    }
}
