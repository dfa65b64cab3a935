/*
 * INodeList that carries its ISortableNodeList key and a completion state, set by Complete and
 * tested by IsComplete.
 */
using System.Collections;
using System.Collections.Generic;

namespace Licensing
{
    internal interface ISubList : INodeList, IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable
    {
        bool IsComplete();
        void Complete();
        ISortableNodeList GetKey();
    }
}
