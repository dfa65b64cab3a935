/*
 * Reads a value by ordinal, or text, from an IResultSet. It also reports whether the result is
 * scalar and returns a ColumnInfo.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IResultReader
    {
        bool IsScalar();
        object GetValue(IResultSet resultSet, int ordinal);
        string GetText(IResultSet resultSet);
        ColumnInfo GetColumnInfo();
    }
}
