/*
 * Extends IDataAccess with join planner creation for a statement, table and join type, and query
 * execution that returns an IResultSet. It also gives access to the connection and an inner
 * IDataAccess, and has a catalog setter.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IDataGateway : IDataAccess
    {
        IJoinPlanner CreateJoinPlanner(SqlStatement statement, SqlTable table, JoinType joinType);
        IResultSet ExecuteQuery(SqlQueryStatement statement, QueryParameterCollection parameters, int level, ValueBinder binder, SqlTable table);
        IDataConnection GetConnection();
        IDataAccess GetInner();
        void SetCatalog(string catalog);
    }
}
