/*
 * Value node with get, set and add, a null check, comparison with another INode, and a depth and
 * an index.
 */
namespace Licensing
{
    internal interface INode
    {
        object GetValue();
        void SetValue(object value);
        void AddValue(object value);
        bool IsNull();
        int CompareTo(INode other);
        int GetDepth();
        int GetIndex();
    }
}
