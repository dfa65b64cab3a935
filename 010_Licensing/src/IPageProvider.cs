/*
 * Returns result rows as a ColumnList of INodeList. IJoinPlanner.AsSource returns this type.
 */
namespace Licensing
{
    internal interface IPageProvider
    {
        ColumnList<INodeList> GetResultRows();
    }
}
