/*
 * Exposes renames and column names, builds a select list or a single column name with optional
 * quoting, and can be cleared.
 */
namespace Licensing
{
    internal interface IColumnMap
    {
        RenameMap<string, string> GetRenames();
        ColumnList<string> GetColumns();
        string GetSelectList(bool quoted);
        string GetColumnName(string name, bool quoted);
        void Clear();
    }
}
