/*
 * A list of INode that is itself an INode, so collections can nest inside each other. It adds
 * sized access and key comparison with another collection.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface INodeCollection : IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable, INode
    {
        int GetSize();
        INode GetNode(int index);
        void AddNode(INode node);
        int CompareKeys(INodeCollection other);
    }
}
