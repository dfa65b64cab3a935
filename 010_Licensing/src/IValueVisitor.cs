/*
 * Receives one IPropertyBag per Visit call; the IVariableScope Call and Invoke overloads take one.
 */
namespace Licensing
{
    internal interface IValueVisitor
    {
        void Visit(IPropertyBag bag);
    }
}
