/*
 * Expression-tree node: parent and child navigation with child replacement, and kind tests for
 * aggregate, constant, column, function, parameter, subquery, wildcard and sortable. It also has
 * alias and name, ordinal and table index state, binding to an IQueryPlanner, and a stored result
 * slot.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IQueryNode : IMatchable
    {
        string GetText();
        IQueryNode GetParent();
        void ReplaceChild(ITreeNode oldChild, ITreeNode newChild);
        ColumnList<ITreeNode> GetChildren();
        bool IsAggregate();
        bool IsConstant();
        bool IsColumn();
        bool IsFunction();
        bool IsParameter();
        bool IsSubquery();
        bool IsWildcard();
        bool IsSortable();
        void ApplyRowMap(IRowMap map);
        string GetAlias();
        string GetName();
        int GetOrdinal();
        void SetOrdinal(int ordinal);
        int GetTableIndex();
        void SetTableIndex(int index);
        ColumnInfo GetColumnInfo(int tableIndex, int ordinal);
        void Bind(IQueryPlanner planner);
        /// <summary>
        /// Evaluate and EvaluateAggregate both map one INodeList row to an INode.
        /// </summary>
        INode Evaluate(INodeList row);
        INode EvaluateAggregate(INodeList row);
        IQueryNode[] GetOperands();
        bool IsEquivalent(IQueryNode other);
        void SetResult(INode value);
        INode GetResult();
    }
}
