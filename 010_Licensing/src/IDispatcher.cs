/*
 * Dispatch is overloaded for an IVariableScope and for a ColumnList of IPropertyBag rows.
 */
namespace Licensing
{
    internal interface IDispatcher
    {
        void Dispatch(IVariableScope scope);
        void Dispatch(ColumnList<IPropertyBag> rows);
    }
}
