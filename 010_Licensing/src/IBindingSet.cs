/*
 * Integer index with a getter and setter, plus IColumnNode entries added one at a time and
 * returned as a ColumnList.
 */
namespace Licensing
{
    internal interface IBindingSet
    {
        int GetIndex();
        void SetIndex(int index);
        void Add(IColumnNode column);
        ColumnList<IColumnNode> GetColumns();
    }
}
