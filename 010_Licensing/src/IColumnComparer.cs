/*
 * Boolean equality test between two SqlColumn values, kept separate from the columns' own Equals.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IColumnComparer
    {
        bool AreEqual(SqlColumn left, SqlColumn right);
    }
}
