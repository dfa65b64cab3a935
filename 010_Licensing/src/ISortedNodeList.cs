/*
 * INodeList with comparison against another ISortedNodeList, Copy and Merge. It builds on
 * INodeList, whereas ISortableNodeList builds on INodeCollection.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface ISortedNodeList : INodeList, IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable
    {
        int CompareTo(ISortedNodeList other);
        ISortedNodeList Copy();
        void Merge(ISortedNodeList other);
    }
}
