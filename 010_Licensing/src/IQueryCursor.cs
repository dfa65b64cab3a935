/*
 * Steps to the next query, reports the current token, reads rows as property bags and exposes
 * column info. Shutdown takes no arguments.
 */
namespace Licensing
{
    internal interface IQueryCursor
    {
        void Shutdown();
        bool TryNextQuery();
        string CurrentToken();
        ColumnList<IPropertyBag> ReadWithFallback();
        ColumnList<IPropertyBag> GetRows();
        ColumnCollection GetInfo();
    }
}
