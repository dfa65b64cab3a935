/*
 * Planner state holder and factory: tables per level, select, group and order node lists, a
 * distinct flag, offset and limit, name bindings, and a query context with its ValueBinder. It
 * also keeps a page map per table and level, creates SQL parsers, and returns parameters for a
 * table.
 */
namespace Licensing
{
    internal interface IQueryPlanner
    {
        bool IsDistinct();
        ColumnList<EvdeFen.Sql.SqlTable> GetTables(int level);
        ColumnList<IQueryNode> GetSelectNodes();
        ColumnList<IQueryNode> GetGroupNodes();
        ColumnList<IQueryNode> GetOrderNodes();
        int GetLevel();
        IQueryContext GetContext();
        ColumnList<IColumnNode> FindColumns(string name);
        /// <summary>
        /// SetRange sets offset and limit in one call, next to the separate SetOffset and SetLimit.
        /// </summary>
        void SetRange(int offset, int limit);
        SortedColumnGroups<IColumnNode, PageValue> GetPageMap(EvdeFen.Sql.SqlTable table, int level);
        EvdeFen.Sql.SqlParser CreateParser(bool strict, EvdeFen.Sql.SqlTable table, bool nested, EvdeFen.Sql.IDataConnection connection);
        EvdeFen.Sql.QueryParameterCollection GetParameters(EvdeFen.Sql.SqlTable table);
        void SetTables(int level, ColumnList<EvdeFen.Sql.SqlTable> tables);
        void SetDistinct(bool distinct);
        void SetContext(IQueryContext context, ValueBinder binder);
        void SetBindings(SortedColumnGroups<string, IBindingSet> bindings, bool replace);
        /// <summary>
        /// Initialize takes the distinct and aggregate flags, the tables, column infos grouped by
        /// name, a column info array and a level in one call.
        /// </summary>
        void Initialize(bool distinct, bool aggregate, ColumnList<EvdeFen.Sql.SqlTable> tables, RenameMap<string, ColumnList<EvdeFen.Sql.ColumnInfo>> columns, EvdeFen.Sql.ColumnInfo[] columnInfos, int level);
        void SetOffset(int offset);
        int GetOffset();
        void SetLimit(int limit);
        int GetLimit();
        bool ContainsTable(EvdeFen.Sql.SqlTable table);
        ValueBinder GetBinder();
    }
}
