/*
 * Factory that builds a ByteSink from a connection, a ColumnInfo and an IPropertyBag of options.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IColumnResolverFactory
    {
        ByteSink Create(HiveConnection connection, ColumnInfo column, IPropertyBag options);
    }
}
