/*
 * Turns one SQLQuery into an array of SQLQuery for a given connection.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IQuerySplitter
    {
        SQLQuery[] Split(HiveConnection connection, SQLQuery query);
    }
}
