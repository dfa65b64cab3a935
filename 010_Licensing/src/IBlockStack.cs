namespace Licensing
{
    /// <summary>
    /// Stack-shaped contract over INodeList blocks: push, peek, pop, depth, and a Remove that takes
    /// one specific block.
    /// </summary>
    internal interface IBlockStack
    {
        void Push(INodeList block);
        void Remove(INodeList block);
        INodeList Peek();
        int GetDepth();
        void Pop();
    }
}
