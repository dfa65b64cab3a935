/*
 * Adds column members on top of ITreeNode, IQueryNode, IMatchable and INode: an owning SqlTable, a
 * column index and ColumnInfo, source expressions, links to another column, derivation of a new
 * node by index and fragment kind, and text output into a CharBuffer.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IColumnNode : ITreeNode, IQueryNode, IMatchable, INode
    {
        SqlTable GetTable();
        void SetTable(SqlTable table);
        string GetColumnName();
        SqlExpression GetExpression();
        SqlExpression GetSourceExpression();
        bool IsResolved();
        void SetColumnIndex(int index);
        int GetColumnIndex();
        void SetColumnInfo(int index, ColumnInfo info);
        void SetSource(IQueryNode source);
        void LinkTo(IColumnNode other);
        IColumnNode Derive(int index, SourceBuilder.Fragment.Kind kind);
        int GetPosition();
        SourceBuilder.Fragment.Kind GetKind();
        CharBuffer AppendTo(CharBuffer buffer);
    }
}
