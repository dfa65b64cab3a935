/*
 * INode with indexed children of the same interface type, a child count and an emptiness check.
 */
namespace Licensing
{
    internal interface ICountableNode : INode
    {
        ICountableNode GetChild(int index);
        int GetCount();
        bool IsEmpty();
    }
}
