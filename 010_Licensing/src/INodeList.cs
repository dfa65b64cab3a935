/*
 * List of INode that, unlike INodeCollection, is not itself an INode. Next to the IList members it
 * declares size, null count, capacity, cloning, a version number and appending another list.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface INodeList : IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable
    {
        int GetSize();
        int GetNullCount();
        int GetCapacity();
        INode GetNode(int index);
        void AddNode(INode node);
        void RemoveNode(INode node);
        INodeList Clone();
        int GetVersion();
        void AddRange(INodeList other);
    }
}
