/*
 * Boolean equality test between two SqlTable values, parallel to IColumnComparer.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface ITableComparer
    {
        bool AreEqual(SqlTable left, SqlTable right);
    }
}
