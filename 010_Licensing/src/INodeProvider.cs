/*
 * One getter that returns a NodeDescriptor. ITypedNode and ITypedNodeList extend it.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface INodeProvider
    {
        NodeDescriptor GetNodeDescriptor();
    }
}
