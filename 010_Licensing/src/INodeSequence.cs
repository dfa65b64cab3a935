/*
 * INodeList that also holds a current INodeList and can compact. It redeclares GetHashCode, which
 * object's public GetHashCode already satisfies.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface INodeSequence : INodeList, IList<INode>, ICollection<INode>, IEnumerable<INode>, System.Collections.IEnumerable
    {
        void Compact();
        INodeList GetCurrent();
        void SetCurrent(INodeList current);
        int GetHashCode();
    }
}
