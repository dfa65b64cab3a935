/*
 * CanResolve and Resolve both take a SqlColumn, and Resolve returns a SqlExpression.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IColumnResolver
    {
        SqlExpression Resolve(SqlColumn column);
        bool CanResolve(SqlColumn column);
    }
}
