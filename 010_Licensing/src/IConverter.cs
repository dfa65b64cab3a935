/*
 * Turns a TNode into a TResult given an IVisitor over TNode, and IVisitor<T>.Accept takes this
 * converter back.
 */
namespace Licensing
{
    internal interface IConverter<TResult, TNode>
    {
        TResult Convert(IVisitor<TNode> visitor, TNode node);
    }
}
