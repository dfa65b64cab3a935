/*
 * Paged join stage. It is configured with offset, limit, page size and flags, initialized from an
 * IQueryPlanner with a level and column infos, and linked to a next stage. It fetches pages and
 * reads or gathers rows as ColumnLists of INodeList. AsSource exposes it as an IPageProvider, and
 * PadWithNulls takes a row and returns a row.
 */
namespace Licensing
{
    internal interface IJoinPlanner
    {
        void Configure(int offset, int limit, int pageSize, int flags);
        IPageProvider AsSource();
        int GetResultCount();
        void Initialize(IQueryPlanner planner, int level, EvdeFen.Sql.ColumnInfo[] columns);
        void CloseStages(bool dispose);
        void SetNextStage(IJoinPlanner next);
        bool FetchPage(bool first);
        ColumnList<INodeList> ReadRows(ColumnList<INodeList> rows);
        ColumnList<INodeList> GatherAllRows();
        int GetColumnCount();
        EvdeFen.Sql.ColumnInfo[] BuildColumnInfo();
        bool HasMorePages(bool fetch);
        bool IsStreamable();
        void SetPageWatcher(EvdeFen.Sql.INextPageWatcher watcher);
        INodeList PadWithNulls(INodeList row);
    }
}
