/*
 * Add stores a PageValue per SqlTable and column and takes a replace flag. Get returns the groups
 * for a table and level, and Clear empties them.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IIndexCache
    {
        void Add(SqlTable table, IColumnNode column, PageValue value, bool replace);
        SortedColumnGroups<IColumnNode, PageValue> Get(SqlTable table, int level);
        void Clear();
    }
}
