/*
 * IQueryNode with IsLeaf and IsRoot tests.
 */
namespace Licensing
{
    internal interface ITreeNode : IQueryNode, IMatchable, INode
    {
        bool IsLeaf();
        bool IsRoot();
    }
}
