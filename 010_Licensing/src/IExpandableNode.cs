/*
 * Tree and query node that can expand into an INodeList, with checks for whether it can expand and
 * whether it already has.
 */
namespace Licensing
{
    internal interface IExpandableNode : ITreeNode, IQueryNode, IMatchable, INode
    {
        void Expand(INodeList row, int index, bool recursive);
        bool IsExpanded();
        bool CanExpand();
        INodeList GetExpansion();
    }
}
