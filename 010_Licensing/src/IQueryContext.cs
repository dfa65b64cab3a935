/*
 * Gives access to query parameters, a parameter table, an integer level, a single parameter by
 * name and a SqlTable.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IQueryContext
    {
        QueryParameterCollection GetParameters();
        ParameterTable GetParameterTable();
        int GetLevel();
        QueryParameter GetParameter(string name);
        SqlTable GetTable();
    }
}
