/*
 * INodeCollection that reports whether it is sorted, and whose Sort takes a descending flag and
 * returns an ISortableNodeList.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface ISortableNodeList : INodeCollection, IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable, INode
    {
        bool IsSorted();
        ISortableNodeList Sort(bool descending);
    }
}
