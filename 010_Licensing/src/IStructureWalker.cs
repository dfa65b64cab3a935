/*
 * Walk takes an IVariableScope; SetRows supplies a ColumnList of property-bag rows.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IStructureWalker
    {
        void Walk(IVariableScope scope);
        void SetRows(ColumnList<IPropertyBag> rows);
    }
}
