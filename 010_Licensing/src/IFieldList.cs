/*
 * Reset, plus a getter that returns the fields as a ColumnList of IPropertyBag.
 */
namespace Licensing
{
    internal interface IFieldList
    {
        void Reset();
        ColumnList<IPropertyBag> GetFields();
    }
}
