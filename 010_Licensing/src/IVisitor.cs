/*
 * Accept takes an IConverter over T for any result type; Copy returns another IVisitor<T>.
 */
namespace Licensing
{
    internal interface IVisitor<T>
    {
        void Accept<TResult>(IConverter<TResult, T> converter);
        IVisitor<T> Copy();
    }
}
