/*
 * Runs one stage of a chained nested-loop join over a table cursor whose concrete type and
 * operations come from a subclass through the abstract members. Stages are linked with
 * SetNextStage, and Configure, Initialize, SetPageWatcher and CloseStages pass down the chain. The
 * stage whose joinType is NONE is the head. It reads its own table row by row and passes each row
 * to the next stage. That stage joins it with every row of its table and passes the combined rows
 * on. Back in the head, rows are projected through the select nodes, then grouping, HAVING, GROUP
 * BY and the limit/offset window are applied through rowsRemaining. Join stages can hold their
 * inner table in a PageBatch filled by LoadPage, and CycleMeter adjusts the block size from
 * measured time per row.
 */
using EvdeFen;
using EvdeFen.Sql;
using System;
using System.Collections.Generic;

namespace Licensing
{
    /// <summary>
    /// TCursor is whatever the subclass opens; the paging paths are used only when that object also
    /// implements IPageResult and its IsPagingSupport() returns true.
    /// </summary>
    internal abstract class JoinCursor<TCursor> : IPageProvider, IJoinPlanner
    {
        protected abstract ColumnInfo[] ResolveColumns(TCursor cursor, IQueryPlanner planner);
        protected abstract void CloseCursor(TCursor cursor);
        /// <summary>
        /// Receives the cacheMode chosen in ResetCursor; a null result leaves freshlyOpened false
        /// and fails the condition Initialize passes to Guard.s.
        /// </summary>
        protected abstract TCursor OpenCursor(IQueryPlanner planner, SqlTable table, ColumnInfo[] outerColumns, int cacheMode);
        protected abstract void RewindCursor(TCursor cursor);
        /// <summary>
        /// Called by NextRow with an IndexValue built from the pre-incremented rowNumber, so the
        /// first fetch after a rewind passes 1; a null result ends every inner scan in this class.
        /// </summary>
        protected abstract INodeList FetchRow(TCursor cursor, INodeList index);
        /// <summary>
        /// Reached only through GetCursorRowCount, which calls it just for paging cursors.
        /// </summary>
        protected abstract int GetRowCount(TCursor cursor);
        /// <summary>
        /// Reached only through GetCursorTotalCount, which calls it just for paging cursors.
        /// </summary>
        protected abstract int GetTotalCount(TCursor cursor);
        /// <summary>
        /// Called from SetPageWatcher, so the cursor must already be open.
        /// </summary>
        protected abstract void WatchPages(TCursor cursor, INextPageWatcher watcher);

        // 构造函数
        protected JoinCursor(SqlTable table, JoinType joinType)
        {
            this.rowNumber = 0;
            cursor = default(TCursor);
            this.table = null;
            // Rows requested per page when the cursor cannot page; Configure overwrites it.
            batchSize = 100;
            needsExpansion = false;
            stoppedEarly = false;
            havingExtraNodes = new ItemList<IQueryNode>();
            groupByExtraNodes = new ItemList<IQueryNode>();
            // Stays -1 on join stages; Initialize sets it only for the head stage, and the -1
            // makes the column loops in BuildColumnInfo and EvaluateColumns run zero times.
            visibleColumnCount = -1;
            resultRows = new ItemList<INodeList>();
            streamNextStage = false;
            this.needsEmptyRow = false;
            // int.MaxValue means no row window; FetchPage(true) resets it from limit and offset.
            this.rowsRemaining = int.MaxValue;
            // -1 for limit and offset means no window; Configure passes -1 to every later stage,
            // so only the head stage applies one.
            limit = -1;
            this.offset = -1;
            collectAll = false;
            this.table = table;
            this.joinType = joinType;
            // Only stages for which IsJoinStage is true get a CycleMeter; LoadPage, its only user,
            // is reached from HasMorePages just for such stages.
            if (!IsJoinStage()) return;
            cycleMeter = new CycleMeter();
        }

        /// <summary>
        /// rowsRemaining counts down as rows are emitted; zero means the limit plus offset rows
        /// have been produced, e.g. limit 0 is reached at once.
        /// </summary>
        private bool IsLimitReached()
        {
            return this.rowsRemaining == 0;
        }

        /// <summary>
        /// Decrements rowsRemaining only at the phase where a row is finally emitted. ProjectRows
        /// passes (true, true) and counts only without groupRows and groupedRows. FlushGroups
        /// passes (false, true) and counts only without groupedRows. ApplyGroupBy passes (false,
        /// false) and always counts. The counter never goes below zero.
        /// </summary>
        private void CountRow(bool grouped, bool regrouped)
        {
            if (this.groupRows == null || !grouped)
            {
                if (this.groupedRows == null || !regrouped)
                {
                    if (this.rowsRemaining > 0)
                    {
                        this.rowsRemaining--;
                    }
                }
            }
        }

        /// <summary>
        /// Compares K() of the result rows with bufferSize; with collectAll the bound becomes
        /// int.MaxValue, so ReadRows keeps reading instead of stopping early.
        /// </summary>
        private bool IsBufferFull()
        {
            return this.GetResultRows().K() >= (this.collectAll ? int.MaxValue : this.bufferSize);
        }

        /// <summary>
        /// For NONE, wraps the single row just read, or returns null when the cursor is exhausted,
        /// which ReadRows takes as the end of its table. For join types, consumes the rest of the
        /// inner cursor, so the caller must rewind before the next outer row.
        /// </summary>
        private ItemList<INodeList> JoinRows(INodeList outer, INodeList inner)
        {
            // Guard.s is given the condition that join stages always receive an outer row; only
            // the head passes null.
            Guard.s(this.joinType.Equals(JoinType.NONE) || outer != null);
            if (this.joinType.Equals(JoinType.NONE))
            {
                if (inner == null)
                {
                    return null;
                }
                var single = new ItemList<INodeList>();
                single.Add(inner);
                return single;
            }
            var joined = new ItemList<INodeList>();
            for (; inner != null; inner = this.NextRow())
            {
                INodeList combined = this.CombineRows(outer, inner);
                // With no joinCondition every inner row is kept, giving a cross product; otherwise
                // only pairs whose condition evaluates to MatchState.m are kept.
                if (this.joinCondition == null || this.joinCondition.Lw(combined).Equals(MatchState.m))
                {
                    joined.Add(combined);
                    // Matches are recorded per pair so ReadUnmatchedRight and ReadUnmatchedLeft
                    // can later emit the rows that never matched.
                    this.MarkMatched(outer, inner);
                }
            }
            // An outer row that found no partner in this pass is remembered for LEFT, FULL and
            // LEFT_ANTI; a later page may still match it and remove it again.
            if (joined.K() == 0)
            {
                this.MarkUnmatched(outer);
            }
            // LEFT_ANTI emits nothing here; its rows come only from ReadUnmatchedLeft through
            // GatherAllRows.
            if (this.joinType.Equals(JoinType.LEFT_ANTI))
            {
                joined.Clear();
            }
            return joined;
        }

        /// <summary>
        /// Builds the row handed to the next stage, always working on UQ() of the surviving side
        /// rather than the row passed in.
        /// </summary>
        private INodeList CombineRows(INodeList outer, INodeList inner)
        {
            INodeList combined;
            // Outer row without partner: Lj is called with PlaceholderValues.y once per column of
            // this table, e.g. three times for a three-column table.
            if (inner == null)
            {
                outer = outer.UQ();
                for (int i = 0; i < this.tableColumnCount; i++)
                {
                    outer.Lj(PlaceholderValues.y);
                }
                combined = outer;
                return combined;
            }
            // Inner row without partner, used by ReadUnmatchedRight: LZ is called with the
            // placeholder once per outer column, filling the outer side.
            if (outer == null)
            {
                outer = inner.UQ();
                for (int i = 0; i < this.outerColumnCount; i++)
                {
                    outer.LZ(PlaceholderValues.y);
                }
                combined = outer;
            }
            else
            {
                outer = outer.UQ();
                // Matched pair: the inner row is passed to Um on the copy of the outer row.
                outer.Um(inner);
                combined = outer;
            }
            return combined;
        }

        /// <summary>
        /// Restarts the inner scan. A buffered page is replayed through pageBatch.q for the given
        /// outer row without touching the cursor; otherwise the cursor is reopened if needed,
        /// rewound, and rowNumber reset so the next FetchRow index is 1.
        /// </summary>
        private void Rewind(INodeList row)
        {
            try
            {
                if (this.pageBatch != null)
                {
                    this.pageBatch.q(row);
                    return;
                }
                if (this.NeedsReopen())
                {
                    this.ResetCursor();
                }
                this.RewindCursor(this.cursor);
                this.rowNumber = 0;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reads the next inner row from the buffered page when one is attached, otherwise from the
        /// cursor.
        /// </summary>
        private INodeList NextRow()
        {
            try
            {
                INodeList result;
                if (this.pageBatch != null)
                {
                    result = this.pageBatch.q();
                }
                else
                {
                    // Once the cursor has been read it is no longer fresh, so the next Rewind
                    // checks NeedsReopen again.
                    this.freshlyOpened = false;
                    result = this.FetchRow(this.cursor, new IndexValue(++this.rowNumber));
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        private bool SupportsPaging()
        {
            return (object)this.cursor is IPageResult && ((IPageResult)(object)this.cursor).IsPagingSupport();
        }

        /// <summary>
        /// A cursor just opened needs no reopen. A non-paging cursor is always reopened before
        /// rewinding. A paging cursor is reopened only when MoveToFirstPage returns false.
        /// </summary>
        private bool NeedsReopen()
        {
            if (this.freshlyOpened)
            {
                return false;
            }
            if (!this.SupportsPaging())
            {
                return true;
            }
            return !((IPageResult)(object)this.cursor).MoveToFirstPage();
        }

        /// <summary>
        /// Falls back to 1 for non-paging cursors and for a reported size of zero or less, so
        /// LoadPage always asks for at least one page per block.
        /// </summary>
        private int GetCacheSize()
        {
            if (this.SupportsPaging())
            {
                int cacheSize = ((IPageResult)(object)this.cursor).GetCacheSize();
                if (cacheSize > 0)
                {
                    return cacheSize;
                }
            }
            return 1;
        }

        /// <summary>
        /// Has no effect on non-paging cursors.
        /// </summary>
        private void SetCacheSize(int size)
        {
            if (this.SupportsPaging())
            {
                ((IPageResult)(object)this.cursor).SetCacheSize(size);
            }
        }

        /// <summary>
        /// Returns -1 for non-paging cursors; LoadPage ignores pageRows in that case because its
        /// loop condition only checks it when paging.
        /// </summary>
        private int GetCursorRowCount()
        {
            try
            {
                if (!this.SupportsPaging())
                {
                    return -1;
                }
                return this.GetRowCount(this.cursor);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Also -1 without paging, so the repeat loop in ReadUnmatchedRight runs a single pass for
        /// such cursors.
        /// </summary>
        private int GetCursorTotalCount()
        {
            try
            {
                if (!this.SupportsPaging())
                {
                    return -1;
                }
                return this.GetTotalCount(this.cursor);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Joins one outer row, or nothing for the head, with the inner rows and pushes the result
        /// through the rest of the chain. A null or empty join result is returned unchanged, since
        /// null tells the head its table is exhausted.
        /// </summary>
        private ItemList<INodeList> ReadJoined(INodeList outer, bool rewind)
        {
            if (rewind)
            {
                this.Rewind(outer);
            }
            INodeList inner = this.NextRow();
            ItemList<INodeList> joined = this.JoinRows(outer, inner);
            if (joined == null || joined.K() == 0)
            {
                return joined;
            }
            // A fresh list is filled because the next stage returns its own resultRows, which that
            // stage clears on its next ReadRows call.
            ItemList<INodeList> result = new ItemList<INodeList>();
            IJoinPlanner next = this.nextStage;
            ItemList<INodeList> rows = next == null ? joined : next.ReadRows(joined);
            result.Y(rows);
            return result;
        }

        /// <summary>
        /// Runs the head's select nodes over joined rows and returns the projected rows, or the
        /// rows unchanged when there are no select nodes. Stops taking rows once the limit is
        /// reached.
        /// </summary>
        private ItemList<INodeList> ProjectRows(ItemList<INodeList> rows, bool keepAll)
        {
            if (this.selectNodes.get_Count() == 0)
            {
                return rows;
            }
            ItemList<INodeList> projected = new ItemList<INodeList>();
            ItemEnumerator<INodeList> it = rows.M();
            try
            {
                while (it.MoveNext())
                {
                    INodeList row = it.get_Current();
                    if (this.IsLimitReached())
                    {
                        break;
                    }
                    ISortableNodeList groupNode = null;
                    bool matched = true;
                    // Only the trailing nodes from visibleColumnCount onward are checked here.
                    // Nodes with LG() true, the kind FindJoinCondition selects, are skipped.
                    int index = this.selectNodes.get_Count() - 1;
                    while (index >= this.visibleColumnCount && matched)
                    {
                        IQueryNode node = this.selectNodes.get_Item(index);
                        if (!node.LG())
                        {
                            INode value = node.Lw(row);
                            // Nodes with Lj() or LZ() true supply the group node for this row and
                            // receive groupRows through LE.
                            if (node.Lj() || node.LZ())
                            {
                                groupNode = (ISortableNodeList)value;
                                node.LE(this.groupRows);
                            }
                            else
                            {
                                // Guard.s is given the condition that every other trailing node
                                // yields a MatchState; with keepAll false, any value other than
                                // MatchState.m drops the row.
                                Guard.s(value is MatchState);
                                matched = (keepAll || value.Equals(MatchState.m));
                            }
                        }
                        index--;
                    }
                    if (!matched)
                    {
                        continue;
                    }
                    INodeList target = null;
                    ItemList<object[]> entries = null;
                    // When grouping is active, the projected row is a MatchEntry registered in
                    // groupRows through PZ, so FlushGroups later emits it from there rather than
                    // from this list.
                    if (this.groupRows != null)
                    {
                        if (groupNode == null)
                        {
                            ISubList entry = new MatchEntry(row.GetSize(), true, groupNode);
                            this.groupRows.PZ(groupNode, entry);
                            target = entry;
                        }
                        else
                        {
                            // The group node can yield several sub-nodes: UP(true) gives the first
                            // and UP(false) the following ones until null. Each gets its own
                            // MatchEntry, so one input row can feed several groups.
                            ISortableNodeList subNode = groupNode.UP(true);
                            while (subNode != null)
                            {
                                if (entries == null)
                                {
                                    entries = new ItemList<object[]>();
                                }
                                ISubList entry = new MatchEntry(row.GetSize(), true, subNode);
                                this.groupRows.PZ(subNode, entry);
                                entries.Add(new object[]
                                {
                                    subNode,
                                    entry
                                });
                                target = entry;
                                subNode = groupNode.UP(false);
                            }
                        }
                        // Reached only when the group node produced no sub-node; the row then
                        // belongs to no group and is dropped.
                        if (target == null)
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // Without grouping, each row gets a new IndexValue sized from the source
                        // row.
                        target = new IndexValue(row.GetSize());
                    }
                    // One target when there is no group node; otherwise every entry made above is
                    // filled separately with its own sub-node.
                    if (groupNode == null || entries == null)
                    {
                        this.EvaluateColumns(row, target, groupNode, keepAll);
                        projected.Add(target);
                    }
                    else
                    {
                        ItemEnumerator<object[]> entryIterator = entries.M();
                        try
                        {
                            while (entryIterator.MoveNext())
                            {
                                object[] array = entryIterator.get_Current();
                                groupNode = (ISortableNodeList)array[0];
                                target = (ISubList)array[1];
                                this.EvaluateColumns(row, target, groupNode, keepAll);
                                projected.Add(target);
                            }
                        }
                        finally
                        {
                            if (entryIterator != null)
                            {
                                ((IDisposable)entryIterator).Dispose();
                            }
                        }
                    }
                    // Counts the row only when neither grouping map exists; otherwise FlushGroups
                    // or ApplyGroupBy counts it when it is emitted.
                    this.CountRow(true, true);
                }
            }
            finally
            {
                if (it != null)
                {
                    ((IDisposable)it).Dispose();
                }
            }
            return projected;
        }

        /// <summary>
        /// Writes three segments in a fixed order: the visible select columns, then the GROUP BY
        /// extras, then the HAVING extras. For example, with 2 visible, 1 GROUP BY extra and 2
        /// HAVING extras the offsets are 0, 2 and 3. FlushGroups strips the HAVING extras from the
        /// end first, which leaves the GROUP BY extras last for ApplyGroupBy to strip.
        /// </summary>
        private void EvaluateColumns(INodeList source, INodeList target, ISortableNodeList groupNode, bool keepAll)
        {
            this.EvaluateNodes(source, target, this.selectNodes, this.visibleColumnCount, 0, this.groupRows, groupNode, keepAll);
            this.EvaluateNodes(source, target, this.groupByExtraNodes, this.groupByExtraNodes.K(), this.visibleColumnCount, this.groupRows, groupNode, keepAll);
            this.EvaluateNodes(source, target, this.havingExtraNodes, this.havingExtraNodes.K(), this.visibleColumnCount + this.groupByExtraNodes.K(), this.groupRows, groupNode, keepAll);
        }

        /// <summary>
        /// Evaluates the first count nodes against source, passing each value to target.Lj. offset
        /// makes i+offset the absolute position that PrepareSelect assigned with LO.
        /// </summary>
        private void EvaluateNodes(INodeList source, INodeList target, ItemList<IQueryNode> nodes, int count, int offset, IRowMap groups, ISortableNodeList groupNode, bool keepAll)
        {
            for (int i = 0; i < count; i++)
            {
                IQueryNode node = nodes.get_Item(i);
                // Nodes with LN() true get DD with the groupRows entry for groupNode before being
                // evaluated. For select and HAVING nodes groups is then non-null, because
                // PrepareSelect creates groupRows whenever it counts such a node.
                if (node.LN())
                {
                    ((IExpandableNode)(object)node).DD(groups.IE(groupNode), i + offset, keepAll);
                }
                INode value = node.Lw(source);
                target.Lj(value);
            }
        }

        /// <summary>
        /// Stores the row window and sizes, then forwards only the sizes; later stages get -1 for
        /// limit and offset so the window is applied once, by the head.
        /// </summary>
        public void Configure(int limit, int offset, int bufferSize, int batchSize)
        {
            this.limit = limit;
            this.offset = offset;
            this.bufferSize = bufferSize;
            this.batchSize = batchSize;
            // Guard.s is given the condition that bufferSize is at least 10.
            Guard.s(this.bufferSize >= 10);
            if (this.nextStage != null)
            {
                this.nextStage.Configure(-1, -1, bufferSize, batchSize);
            }
        }

        /// <summary>
        /// Fills and returns the shared resultRows list, which every call clears first, so callers
        /// must use it before the next call. The head stage reads its own table. A join stage joins
        /// each row of outerRows with its table.
        /// </summary>
        public ItemList<INodeList> ReadRows(ItemList<INodeList> outerRows)
        {
            this.resultRows.Clear();
            ItemList<INodeList> result;
            if (this.IsLimitReached())
            {
                result = this.GetResultRows();
                return result;
            }
            if (this.joinType.Equals(JoinType.NONE))
            {
                // restart is set by FetchPage, so the first page starts from the top of the head's
                // table.
                bool rewind = this.restart;

                // With a streamable chain, unless the last call stopped early, downstream pages
                // are advanced first; the head is rewound only when HasMorePages reports a new
                // page combination.
                if (this.streamNextStage && !this.stoppedEarly)
                {
                    rewind = this.HasMorePages(this.restart);
                }
                do
                {
                    // Set when reading stops for the limit or a full buffer. The next call then
                    // resumes from the current cursor position instead of rewinding.
                    this.stoppedEarly = false;
                    do
                    {
                        ItemList<INodeList> rows = this.ReadJoined(null, rewind);
                        while (rows != null)
                        {
                            this.GetResultRows().Y(this.ProjectRows(rows, false));
                            // The head's joinType is NONE, so the buffer check always applies
                            // here.
                            if (this.IsLimitReached() || (!this.IsJoinStage() && this.IsBufferFull()))
                            {
                                this.stoppedEarly = true;
                                break;
                            }
                            rows = this.ReadJoined(null, false);
                        }
                        // After a complete pass the head must be rewound to join its rows with the
                        // next downstream page.
                        rewind = !this.stoppedEarly;
                    }
                    while (this.streamNextStage && !this.IsBufferFull() && !this.IsLimitReached() && this.HasMorePages(false));
                    // When a pass produced nothing, or collectAll needs everything, rows that only
                    // outer joins produce are pulled from the chain and projected as well.
                    if (this.GetResultRows().K() == 0 || this.collectAll)
                    {
                        this.GetResultRows().Y(this.ProjectRows(this.GatherAllRows(), false));
                    }
                }
                while (!this.FlushGroups(!this.stoppedEarly));
                this.ApplyGroupBy();
                result = this.GetResultRows();
                return result;
            }
            ItemEnumerator<INodeList> it = outerRows.M();
            try
            {
                while (it.MoveNext())
                {
                    INodeList outer = it.get_Current();
                    // Each outer row restarts the inner scan (rewind true), since JoinRows
                    // consumed the whole inner table for the previous one.
                    this.GetResultRows().Y(this.ReadJoined(outer, true));
                }
                result = this.GetResultRows();
                return result;
            }
            finally
            {
                if (it != null)
                {
                    ((IDisposable)it).Dispose();
                }
            }
        }

        /// <summary>
        /// Collects rows that exist only because of outer joins: this stage's unmatched left and
        /// right rows, passed through the later stages, then the later stages' own such rows. The
        /// head has neither map, because Initialize calls PrepareOuterJoin only for join stages, so
        /// it just delegates.
        /// </summary>
        public ItemList<INodeList> GatherAllRows()
        {
            ItemList<INodeList> result = new ItemList<INodeList>();
            result.Y(this.ReadUnmatchedLeft());
            result.Y(this.ReadUnmatchedRight());
            IJoinPlanner next = this.nextStage;
            if (next != null)
            {
                ItemList<INodeList> nextRows = new ItemList<INodeList>();
                if (result.K() > 0)
                {
                    // Only a join stage repeats over the next stage's pages; for the head, more is
                    // false and the rows are joined once.
                    bool more = this.IsJoinStage() && next.HasMorePages(true);
                    do
                    {
                        nextRows.Y(next.ReadRows(result));
                    }
                    while (more && next.HasMorePages(false));
                }
                nextRows.Y(next.GatherAllRows());
                result = nextRows;
            }
            return result;
        }

        /// <summary>
        /// Appends a NullRow for every column of this stage's table and of every later stage,
        /// giving a row as wide as the whole chain's table columns.
        /// </summary>
        public INodeList PadWithNulls(INodeList row)
        {
            for (int i = 0; i < this.tableColumnCount; i++)
            {
                row.Lj(new NullRow(null));
            }
            INodeList result;
            if (this.nextStage != null)
            {
                result = this.nextStage.PadWithNulls(row);
            }
            else
            {
                result = row;
            }
            return result;
        }

        /// <summary>
        /// Binds the select nodes to the planner and counts the node kinds. From these counts it
        /// decides grouping, collectAll, needsEmptyRow and the positions of the GROUP BY and HAVING
        /// extra nodes.
        /// </summary>
        private void PrepareSelect()
        {
            int expandableCount = 0;
            int groupedCount = 0;
            int orderedGroupCount = 0;
            int sortedCount = 0;
            ItemEnumerator<IQueryNode> it = this.selectNodes.M();
            try
            {
                while (it.MoveNext())
                {
                    IQueryNode node = it.get_Current();
                    node.LS(this.planner);
                    if (node.LN())
                    {
                        expandableCount++;
                        // needsExpansion turns true when any node with LN() true reports UE(), and
                        // then sends FlushGroups down its second branch.
                        this.needsExpansion = (this.needsExpansion || ((IExpandableNode)(object)node).UE());
                    }
                    if (node.Lj())
                    {
                        groupedCount++;
                        if (node.Um())
                        {
                            orderedGroupCount++;
                        }
                    }
                    if (node.LZ())
                    {
                        sortedCount++;
                    }
                }
            }
            finally
            {
                if (it != null)
                {
                    ((IDisposable)it).Dispose();
                }
            }
            // Extra nodes get positions after the visible columns, GROUP BY extras first, then
            // HAVING extras; this must match the offsets EvaluateColumns passes.
            int position = this.visibleColumnCount;
            if (this.groupByNode != null)
            {
                this.groupedRows = new RowGroupMap<INodeCollection, INodeList>();
                it = this.groupByExtraNodes.M();
                try
                {
                    while (it.MoveNext())
                    {
                        IQueryNode node = it.get_Current();
                        node.LO(position++);
                    }
                }
                finally
                {
                    if (it != null)
                    {
                        ((IDisposable)it).Dispose();
                    }
                }
                this.groupByNode.LS(this.planner);
            }
            if (this.havingNode != null)
            {
                it = this.havingExtraNodes.M();
                try
                {
                    while (it.MoveNext())
                    {
                        IQueryNode node = it.get_Current();
                        node.LO(position++);
                        if (node.LN())
                        {
                            expandableCount++;
                        }
                    }
                }
                finally
                {
                    if (it != null)
                    {
                        ((IDisposable)it).Dispose();
                    }
                }
                this.havingNode.LS(this.planner);
            }
            // For example, one LN() node and no Lj() nodes gives collectAll true and needsEmptyRow
            // true. One Lj() node with Um() true plus one LZ() node throws.
            if (expandableCount > 0 || groupedCount > 0 || sortedCount > 0)
            {
                this.collectAll = (orderedGroupCount == 0);
                if (!this.collectAll && sortedCount > 0)
                {
                    throw new Exception("ORDER BY cannot be used in this expression.");
                }
                // groupRows exists exactly when at least one of the three counts is positive.
                this.groupRows = new OrderTracker();
            }
            this.needsEmptyRow = (expandableCount > 0 && groupedCount == 0);
        }

        /// <summary>
        /// RIGHT and FULL remember matched right rows, and LEFT, FULL and LEFT_ANTI remember
        /// matched and unmatched left rows. INNER, CROSS and LEFT_SEMI get neither, so MarkMatched
        /// and MarkUnmatched do nothing for them.
        /// </summary>
        private void PrepareOuterJoin()
        {
            if (this.joinType.Equals(JoinType.RIGHT) || this.joinType.Equals(JoinType.FULL))
            {
                this.matchedRightKeys = new Dictionary<int, object>();
            }
            if (this.joinType.Equals(JoinType.LEFT) || this.joinType.Equals(JoinType.FULL) || this.joinType.Equals(JoinType.LEFT_ANTI))
            {
                this.unmatchedLeftRows = new PendingRows();
                this.matchedLeftKeys = new Dictionary<int, object>();
            }
        }

        /// <summary>
        /// Moves entries from groupRows into the result and returns true when ReadRows may stop.
        /// allRead says the head's table was fully read, which lets entries whose Ij() is true be
        /// emitted too.
        /// </summary>
        private bool FlushGroups(bool allRead)
        {
            if (this.groupRows == null || this.groupRows.IN())
            {
                // groupRows is non-null beyond this point, because needsEmptyRow is only set when
                // PrepareSelect also created groupRows.
                if (!this.needsEmptyRow)
                {
                    return true;
                }
                // With needsEmptyRow, one all-null row spanning the chain is projected with
                // keepAll, so the result is not empty when no input rows arrive; the flag is
                // cleared below, so this happens once.
                INodeList emptyRow = this.PadWithNulls(new IndexValue(0));
                ItemList<INodeList> rows = new ItemList<INodeList>();
                rows.Add(emptyRow);
                this.ProjectRows(rows, true);
            }
            this.needsEmptyRow = false;
            // Rows projected earlier were registered in groupRows; the output is rebuilt from its
            // entries.
            this.GetResultRows().Clear();
            ItemList<ISortableNodeList> flushed = new ItemList<ISortableNodeList>();
            try
            {
                if (!this.needsExpansion && this.havingNode == null && this.groupByNode == null)
                {
                    IEnumerator<ISubList> iterator = this.groupRows.IH().GetEnumerator();
                    try
                    {
                        while (iterator.MoveNext())
                        {
                            ISubList item = iterator.Current;
                            if (!item.Ij() || allRead)
                            {
                                if (this.IsLimitReached())
                                {
                                    // Setting allRead before returning makes the finally block
                                    // pass null to IO instead of the flushed list.
                                    allRead = true;
                                    return true;
                                }
                                flushed.Add(item.Em());
                                this.GetResultRows().Add(item);
                                this.CountRow(false, true);
                            }
                        }
                        // False only when reading is unfinished and nothing was emitted, which
                        // makes ReadRows loop again.
                        return allRead || this.GetResultRows().K() > 0;
                    }
                    finally
                    {
                        if (iterator != null)
                        {
                            iterator.Dispose();
                        }
                    }
                }
                else
                {
                    IEnumerator<ISubList> iterator = this.groupRows.IH().GetEnumerator();
                    try
                    {
                        while (iterator.MoveNext())
                        {
                            ISubList item = iterator.Current;
                            if (!item.Ij() || allRead)
                            {
                                if (this.IsLimitReached())
                                {
                                    allRead = true;
                                    return true;
                                }
                                flushed.Add(item.Em());
                                for (int i = 0; i < this.visibleColumnCount; i++)
                                {
                                    IQueryNode node = this.selectNodes.get_Item(i);
                                    if (node.LN())
                                    {
                                        // Visible nodes with LN() true get Lf with the entry
                                        // before it is emitted.
                                        node.Lf(item);
                                    }
                                }
                                if (this.havingNode == null)
                                {
                                    this.GetResultRows().Add(item);
                                    this.CountRow(false, true);
                                }
                                else
                                {
                                    if (this.havingNode.Lf(item).Equals(MatchState.m))
                                    {
                                        // The HAVING extras are the last segment written by
                                        // EvaluateColumns, so removing this many trailing entries
                                        // leaves the visible and GROUP BY columns.
                                        int remaining = this.havingExtraNodes.K();
                                        for (int i = item.Count - 1; i >= 0 && remaining > 0; i--)
                                        {
                                            item.RemoveAt(i);
                                            remaining--;
                                        }
                                        this.GetResultRows().Add(item);
                                        this.CountRow(false, true);
                                    }
                                }
                            }
                        }
                        return allRead || this.GetResultRows().K() > 0;
                    }
                    finally
                    {
                        if (iterator != null)
                        {
                            iterator.Dispose();
                        }
                    }
                }
            }
            finally
            {
                // Unless everything was read, IO receives the sub-nodes emitted in this pass.
                this.groupRows.IO(!allRead ? flushed : null);
            }
        }

        /// <summary>
        /// Regroups the result rows by the GROUP BY key, strips the GROUP BY extra columns, and
        /// re-emits the rows from groupedRows in its order up to the limit.
        /// </summary>
        private void ApplyGroupBy()
        {
            if (this.groupByNode == null)
            {
                return;
            }
            try
            {
                ItemEnumerator<INodeList> iterator = this.GetResultRows().M();
                try
                {
                    while (iterator.MoveNext())
                    {
                        INodeList row = iterator.get_Current();
                        GroupKey key = (GroupKey)this.groupByNode.Lf(row);
                        // For example, with two GROUP BY extras, RemoveAt is called twice at the
                        // end of each row, after FlushGroups already removed the HAVING extras.
                        int remaining = this.groupByExtraNodes.K();
                        for (int i = row.Count - 1; i >= 0; i--)
                        {
                            if (remaining <= 0)
                            {
                                break;
                            }
                            row.RemoveAt(i);
                            remaining--;
                        }
                        this.groupedRows.Pj(key, row);
                    }
                }
                finally
                {
                    if (iterator != null)
                    {
                        ((IDisposable)iterator).Dispose();
                    }
                }
                this.GetResultRows().Clear();
                IEnumerator<INodeList> groups = this.groupedRows.IH().GetEnumerator();
                try
                {
                    while (groups.MoveNext())
                    {
                        INodeList item = groups.Current;
                        if (this.IsLimitReached())
                        {
                            break;
                        }
                        this.GetResultRows().Add(item);
                        // (false, false) always counts, so the limit is applied to the grouped
                        // rows.
                        this.CountRow(false, false);
                    }
                }
                finally
                {
                    if (groups != null)
                    {
                        groups.Dispose();
                    }
                }
            }
            finally
            {
                // Cleared even on failure so no rows carry into the next ReadRows.
                this.groupedRows.Clear();
            }
        }

        /// <summary>
        /// Records both sides of a matching pair by their Uk() value, so rows with equal Uk()
        /// values count as one. Only key presence matters; the shared present object is stored as
        /// the value.
        /// </summary>
        private void MarkMatched(INodeList outer, INodeList inner)
        {
            if (this.matchedRightKeys != null)
            {
                int hashCode = inner.Uk();
                if (!this.matchedRightKeys.ContainsKey(hashCode))
                {
                    this.matchedRightKeys.Add(hashCode, JoinCursor<TCursor>.present);
                }
            }
            if (this.matchedLeftKeys != null)
            {
                int hashCode = outer.Uk();
                if (!this.matchedLeftKeys.ContainsKey(hashCode))
                {
                    this.matchedLeftKeys.Add(hashCode, JoinCursor<TCursor>.present);
                }
                if (this.unmatchedLeftRows != null)
                {
                    // With paged inner tables an outer row is joined once per page; a row marked
                    // unmatched on an earlier page is removed once a later page matches it.
                    this.unmatchedLeftRows.Remove(hashCode);
                }
            }
        }

        private void MarkUnmatched(INodeList outer)
        {
            if (this.unmatchedLeftRows == null)
            {
                return;
            }
            int hashCode = outer.Uk();
            // An outer row that matched on an earlier page is not marked unmatched again.
            if (this.matchedLeftKeys.ContainsKey(hashCode))
            {
                return;
            }
            this.unmatchedLeftRows.V(hashCode, outer);
        }

        /// <summary>
        /// For RIGHT and FULL, rescans this stage's whole table and returns each row whose Uk()
        /// never matched, padded on the outer side.
        /// </summary>
        private ItemList<INodeList> ReadUnmatchedRight()
        {
            ItemList<INodeList> result = new ItemList<INodeList>();
            if (this.matchedRightKeys == null)
            {
                return result;
            }
            // The buffered page is detached so Rewind and NextRow go to the cursor itself; the
            // finally block restores it even if reading fails.
            PageBatch batch = this.pageBatch;
            this.pageBatch = null;
            try
            {
                this.Rewind(null);
                if (batch != null)
                {
                    this.SetCacheSize(1);
                    this.GetCursorRowCount();
                }
                do
                {
                    for (INodeList row = this.NextRow(); row != null; row = this.NextRow())
                    {
                        if (!this.matchedRightKeys.ContainsKey(row.Uk()))
                        {
                            result.Add(this.CombineRows(null, row));
                        }
                    }
                }
                while (batch != null && this.GetCursorTotalCount() > 0);
            }
            finally
            {
                this.pageBatch = batch;
            }
            // Cleared so a second GatherAllRows call adds no right rows again.
            this.matchedRightKeys = null;
            return result;
        }

        /// <summary>
        /// Returns every outer row still recorded as unmatched, padded with placeholders for this
        /// table's columns.
        /// </summary>
        private ItemList<INodeList> ReadUnmatchedLeft()
        {
            ItemList<INodeList> result = new ItemList<INodeList>();
            if (this.unmatchedLeftRows == null)
            {
                return result;
            }
            ItemEnumerator<INodeList> iterator = this.unmatchedLeftRows.l().M();
            try
            {
                while (iterator.MoveNext())
                {
                    INodeList row = iterator.get_Current();
                    result.Add(this.CombineRows(row, null));
                }
            }
            finally
            {
                if (iterator != null)
                {
                    ((IDisposable)iterator).Dispose();
                }
            }
            // Both maps are dropped so later calls return nothing and MarkUnmatched stops
            // recording.
            this.unmatchedLeftRows = null;
            this.matchedLeftKeys = null;
            return result;
        }

        /// <summary>
        /// The same list instance every time; ReadRows clears it on each call.
        /// </summary>
        public ItemList<INodeList> GetResultRows()
        {
            ItemList<INodeList> rows = this.resultRows;
            return rows;
        }

        public IPageProvider AsSource()
        {
            return this;
        }

        public int GetResultCount()
        {
            int result = this.resultRows.K();
            return result;
        }

        /// <summary>
        /// Must follow SetNextStage and Configure, since it passes limit and offset to the planner
        /// and initializes the next stage. It opens the cursor, resolves this table's columns and
        /// prepares either the select pipeline for the head or the outer-join bookkeeping for join
        /// stages.
        /// </summary>
        public void Initialize(IQueryPlanner planner, int outerColumnCount, ColumnInfo[] outerColumns)
        {
            Guard.s(outerColumnCount >= 0);
            this.planner = planner;
            this.outerColumns = outerColumns;
            this.outerColumnCount = outerColumnCount;
            this.planner.PO(this.limit, this.offset);
            this.ResetCursor();
            // Guard.s is given the condition that OpenCursor returned a cursor.
            Guard.s(!((object)this.cursor == null));
            this.tableColumns = this.ResolveTableColumns();
            this.tableColumnCount = this.tableColumns.Length;
            this.MapColumns();
            if (this.nextStage != null)
            {
                // The next stage's outer side is this stage's outer columns followed by its table
                // columns, e.g. 2 outer plus 3 table columns give 5.
                int outerCount = (this.outerColumns == null) ? 0 : this.outerColumns.Length;
                int tableCount = this.tableColumns.Length;
                ColumnInfo[] array = new ColumnInfo[outerCount + tableCount];
                for (int i = 0; i < outerCount; i++)
                {
                    array[i] = this.outerColumns[i];
                }
                for (int i = 0; i < tableCount; i++)
                {
                    array[outerCount + i] = this.tableColumns[i];
                }
                this.nextStage.Initialize(this.planner, this.outerColumnCount + this.tableColumnCount, array);
            }
            if (this.joinType.Equals(JoinType.NONE))
            {
                this.selectNodes = this.planner.UB();
                // Runs before AttachTable and PrepareSelect, since BindValue can insert new
                // ExpressionField nodes that those steps then see.
                this.BindParameters();
                this.visibleColumnCount = this.planner.UN();
                // The first HAVING and GROUP BY node drive filtering and keying; any further nodes
                // become extras evaluated into hidden trailing columns.
                this.havingNode = this.SplitFirst(this.planner.UH(), this.havingExtraNodes);
                this.groupByNode = this.SplitFirst(this.planner.UG(), this.groupByExtraNodes);
                this.AttachTable(this.selectNodes);
                this.PrepareSelect();
                // Streaming is used only when every later stage is a join stage, as IsStreamable
                // requires.
                this.streamNextStage = (this.nextStage != null && this.nextStage.IsStreamable());
            }
            else
            {
                this.PrepareOuterJoin();
                // pageMap is later handed to each PageBatch created by LoadPage.
                this.pageMap = this.planner.Pc(this.table, this.outerColumnCount);
            }
            // Runs for every stage, including the head.
            this.FindJoinCondition();
        }

        /// <summary>
        /// Opens a new cursor, closing only this stage's current one first; later stages are left
        /// open.
        /// </summary>
        private void ResetCursor()
        {
            if (this.cursor != null)
            {
                this.CloseStages(false);
            }
            int cacheMode = this.planner.Uj().Ey();
            // When CacheRules.F rejects the planner's mode, join stages use 16 and the head uses
            // 0.
            if (!CacheRules.F(cacheMode))
            {
                if (this.IsJoined())
                {
                    cacheMode = 16;
                }
                else
                {
                    cacheMode = 0;
                }
            }
            TCursor opened = this.OpenCursor(this.planner, this.table, this.outerColumns, cacheMode);
            // A just-opened cursor lets the next Rewind skip reopening.
            this.freshlyOpened = (opened != null);
            this.cursor = opened;
        }

        /// <summary>
        /// Takes the first select node with LG() true whose UA() compares equal to this table's
        /// alias. If none exists, joinCondition stays null and JoinRows keeps every pair.
        /// </summary>
        private void FindJoinCondition()
        {
            ItemEnumerator<IQueryNode> iterator = this.planner.UB().M();
            try
            {
                while (iterator.MoveNext())
                {
                    IQueryNode node = iterator.get_Current();
                    if (node.LG())
                    {
                        if (AliasComparer.F(node.UA(), this.table.GetAlias()) == 0)
                        {
                            this.joinCondition = node;
                            node.LS(this.planner);
                            return;
                        }
                    }
                }
            }
            finally
            {
                if (iterator != null)
                {
                    ((IDisposable)iterator).Dispose();
                }
            }
        }

        /// <summary>
        /// Splits a list into its first node, returned, and the rest, copied into rest. For example
        /// [h, a, b] returns h with rest [a, b]. An empty list returns null and leaves rest empty.
        /// </summary>
        private IQueryNode SplitFirst(ItemList<IQueryNode> nodes, ItemList<IQueryNode> rest)
        {
            rest.Clear();
            IQueryNode result;
            if (nodes.K() <= 0)
            {
                result = null;
            }
            else
            {
                for (int i = 1; i < nodes.K(); i++)
                {
                    rest.Add(nodes.LN(i));
                }
                result = nodes.LN(0);
            }
            return result;
        }

        /// <summary>
        /// True for every joinType except NONE, unlike IsJoinStage, which accepts only its listed
        /// types.
        /// </summary>
        private bool IsJoined()
        {
            bool result = !this.joinType.Equals(JoinType.NONE);
            return result;
        }

        private ColumnInfo[] ResolveTableColumns()
        {
            ColumnInfo[] result = this.ResolveColumns(this.cursor, this.planner);
            return result;
        }

        private void MapColumns()
        {
            this.BuildColumnMap(this.table, this.planner, this.tableColumns);
        }

        /// <summary>
        /// Binding is skipped when the planner has no binder or its s() is false.
        /// </summary>
        private void BindParameters()
        {
            ValueBinder binder = this.planner.ID();
            if (binder == null)
            {
                return;
            }
            if (!binder.s())
            {
                return;
            }
            this.ResolveValues(binder, this.selectNodes);
        }

        /// <summary>
        /// For each node, follows Lk() to the end of the chain; if that last node is an
        /// ExpressionField it receives this stage's table through ID.
        /// </summary>
        private void AttachTable(ItemList<IQueryNode> nodes)
        {
            ItemEnumerator<IQueryNode> iterator = nodes.M();
            try
            {
                while (iterator.MoveNext())
                {
                    IQueryNode node = iterator.get_Current();
                    IQueryNode last = node;
                    for (IQueryNode child = node.Lk(); child != null; child = child.Lk())
                    {
                        last = child;
                    }
                    if (last is ExpressionField)
                    {
                        ((ExpressionField)(object)last).ID(this.table);
                    }
                }
            }
            finally
            {
                if (iterator != null)
                {
                    ((IDisposable)iterator).Dispose();
                }
            }
        }

        /// <summary>
        /// Must be set before Configure and Initialize, which forward to it.
        /// </summary>
        public void SetNextStage(IJoinPlanner next)
        {
            this.nextStage = next;
        }

        /// <summary>
        /// Reads the next page of results from the head stage and returns whether any rows remain
        /// after the offset is skipped. On the first page the window is limit plus offset rows, and
        /// offset is ignored when limit is negative.
        /// </summary>
        public bool FetchPage(bool first)
        {
            this.restart = first;
            int skip = 0;
            if (first)
            {
                this.rowsRemaining = int.MaxValue;
                if (this.limit >= 0)
                {
                    this.rowsRemaining = this.limit;
                    if (this.offset >= 0)
                    {
                        // For example, limit 10 and offset 5 allow 15 rows and skip 5. If the
                        // first page holds 3, all are removed and 2 remain to skip; the recursive
                        // call refills the same list, and the loop goes on removing from it.
                        this.rowsRemaining += this.offset;
                        skip = this.offset;
                    }
                }
            }
            ItemList<INodeList> rows = this.ReadRows(null);
            while (skip > 0 && rows != null && rows.K() > 0)
            {
                while (skip > 0 && rows.K() > 0)
                {
                    rows.RemoveAt(0);
                    skip--;
                }
                if (rows.K() > 0)
                {
                    return true;
                }
                this.FetchPage(false);
            }
            return rows != null && rows.K() > 0;
        }

        /// <summary>
        /// True only if this stage and every later stage are join stages; the head is never
        /// streamable itself.
        /// </summary>
        public bool IsStreamable()
        {
            bool result = this.IsJoinStage() && (this.nextStage == null || this.nextStage.IsStreamable());
            return result;
        }

        /// <summary>
        /// Advances the chain's pages like nested loops, with the last stage moving fastest and
        /// returning whether a page combination is available. When the downstream stage runs out,
        /// this join stage loads its next page and restarts the downstream one. The head only
        /// reports the downstream answer.
        /// </summary>
        public bool HasMorePages(bool first)
        {
            bool result = false;
            if (this.nextStage != null)
            {
                result = this.nextStage.HasMorePages(first);
                if (!result)
                {
                    if (first)
                    {
                        // On the first call, an empty downstream chain has nothing to restart.
                        return false;
                    }
                    return this.IsJoinStage() && this.LoadPage(false) && this.nextStage.HasMorePages(true);
                }
                if (!first)
                {
                    return true;
                }
            }
            if (!this.IsJoinStage())
            {
                return result;
            }
            // On the first call, a join stage reports true even when its first page loaded no
            // rows.
            return this.LoadPage(first) || first;
        }

        /// <summary>
        /// NONE, and any type not listed, is not a join stage.
        /// </summary>
        private bool IsJoinStage()
        {
            bool result = this.joinType.Equals(JoinType.INNER) || this.joinType.Equals(JoinType.LEFT_SEMI) || this.joinType.Equals(JoinType.RIGHT) || this.joinType.Equals(JoinType.LEFT) || this.joinType.Equals(JoinType.LEFT_ANTI) || this.joinType.Equals(JoinType.FULL) || this.joinType.Equals(JoinType.CROSS);
            return result;
        }

        /// <summary>
        /// Fills a PageBatch from this stage's cursor and attaches it, so later rewinds replay it
        /// instead of reading the cursor. Returns whether batch.h() is positive afterwards.
        /// </summary>
        private bool LoadPage(bool first)
        {
            PageBatch batch = this.pageBatch;
            if (batch != null)
            {
                batch.Clear();
            }
            else
            {
                batch = new PageBatch(this.pageMap, this.tableColumns, this.outerColumns);
            }
            // Detached while loading so NextRow reads from the cursor, not from the batch being
            // filled.
            this.pageBatch = null;
            int pageRows = -1;
            int pagesPerBlock = this.GetCacheSize();
            bool paging = this.SupportsPaging();
            if (first)
            {
                // The first load starts from the top of the table and takes the page size from
                // GetCursorRowCount.
                this.Rewind(null);
                pageRows = this.GetCursorRowCount();
            }
            else
            {
                this.cycleMeter.UpdateRates();
                // Later loads adjust pages per block from the measured timing, and the new size is
                // also set as the cursor's cache size.
                pagesPerBlock = this.cycleMeter.LogCycle();
                this.SetCacheSize(pagesPerBlock);
                pageRows = this.GetCursorTotalCount();
            }
            int pendingPages = pagesPerBlock;
            this.cycleMeter.RecordCycle(pendingPages);
            int pagesLeft = pagesPerBlock;
            while (pagesLeft > 0 && (!paging || pageRows > 0))
            {
                // Rows expected per page: the cursor's page size when paging, otherwise batchSize,
                // e.g. 100 by default.
                int wanted = paging ? pageRows : this.batchSize;
                batch.l(batch.h() + wanted);
                int before = batch.h();
                bool more;
                do
                {
                    more = batch.h(this.NextRow());
                }
                while (more);
                // If batch.h() grew by less than wanted, e.g. by 40 of 100, the cursor is
                // exhausted and loading stops.
                if (batch.h() - before < wanted)
                {
                    break;
                }
                pagesLeft--;
                if (pagesLeft > 0)
                {
                    pageRows = this.GetCursorTotalCount();
                }
                else if (first && batch.h() < this.batchSize)
                {
                    pagesLeft = pagesPerBlock;
                    pendingPages += pagesPerBlock;
                    pageRows = this.GetCursorTotalCount();
                }
            }
            this.cycleMeter.SetPending(pendingPages);
            // The cursor's cache size is set back to 1 after loading.
            this.SetCacheSize(1);
            int loaded = batch.h();
            this.pageBatch = batch;
            this.cycleMeter.SetCountDelta(loaded);
            return loaded > 0;
        }

        /// <summary>
        /// Closes this stage's cursor; with all set, every later stage is closed too. ResetCursor
        /// passes false so only its own cursor is replaced.
        /// </summary>
        public void CloseStages(bool all)
        {
            this.CloseCursor(this.cursor);
            this.cursor = default(TCursor);
            if (all && this.nextStage != null)
            {
                this.nextStage.CloseStages(all);
            }
        }

        public int GetColumnCount()
        {
            int result = this.BuildColumnInfo().Length;
            return result;
        }

        /// <summary>
        /// Builds the result column list once and caches it in resultColumns. Each visible select
        /// node adds one ColumnInfo per part from Uy(); position runs across all parts while
        /// subPosition restarts per node. For example, nodes with 2 and 1 parts give (0,0), (1,1),
        /// (2,0).
        /// </summary>
        public ColumnInfo[] BuildColumnInfo()
        {
            ColumnInfo[] array;
            if (this.resultColumns != null)
            {
                array = this.resultColumns;
            }
            else
            {
                ItemList<ColumnInfo> columns = new ItemList<ColumnInfo>();
                int position = 0;
                // Called before Initialize, or on a join stage, visibleColumnCount is -1, so the
                // cached result has no columns.
                for (int i = 0; i < this.visibleColumnCount; i++)
                {
                    IQueryNode node = this.selectNodes.LN(i);
                    int subPosition = 0;
                    IQueryNode[] parts = node.Uy();
                    for (int j = 0; j < parts.Length; j++)
                    {
                        IQueryNode part = parts[j];
                        ColumnInfo columnInfo;
                        columnInfo = part.Py(position, subPosition);
                        // Guard.s is given the condition that Py returned a column.
                        Guard.s(!((object)columnInfo == null));
                        columns.Add(columnInfo);
                        subPosition++;
                        position++;
                    }
                }
                this.resultColumns = columns.d(typeof(ColumnInfo));
                array = this.resultColumns;
            }
            return array;
        }

        /// <summary>
        /// The cursor must be open, so this belongs after Initialize.
        /// </summary>
        public void SetPageWatcher(INextPageWatcher watcher)
        {
            this.WatchPages(this.cursor, watcher);
            if (this.nextStage != null)
            {
                this.nextStage.SetPageWatcher(watcher);
            }
        }

        /// <summary>
        /// Keys each table column by the column alias for query-derived tables, by
        /// "name::tableAlias" for nested joins, and by the plain column name otherwise, all
        /// lowercased. For example, Id with alias T in a nested join becomes "id::t". The map then
        /// goes to planner.y with the sources from SourceBuilder.b.
        /// </summary>
        protected virtual void BuildColumnMap(SqlTable table, IQueryPlanner planner, ColumnInfo[] columns)
        {
            bool fromQuery = table.GetQuery() != null;
            bool nestedJoin = table.GetNestedJoin() != null;
            ColumnMap<string, ItemList<ColumnInfo>> columnsByName = new ColumnMap<string, ItemList<ColumnInfo>>();
            ColumnInfo[] condition = columns;
            for (int i = 0; i < condition.Length; i++)
            {
                ColumnInfo columnInfo = condition[i];
                // fromQuery takes precedence when both a query and a nested join are present.
                string text = fromQuery ? columnInfo.GetColumnAlias() : (nestedJoin ? (columnInfo.GetColumnName() + "::" + columnInfo.GetTableAlias()) : columnInfo.GetColumnName());
                var matches = new ItemList<ColumnInfo>();
                matches.Add(columnInfo);
                columnsByName.X(text.ToLower(), matches);
            }
            ItemList<SqlTable> sources = SourceBuilder.b(table);
            planner.y(fromQuery, nestedJoin, sources, columnsByName, columns, this.outerColumnCount);
        }

        protected virtual void ResolveValues(ValueBinder binder, ItemList<IQueryNode> nodes)
        {
            ItemEnumerator<IQueryNode> iterator = nodes.M();
            try
            {
                while (iterator.MoveNext())
                {
                    IQueryNode node = iterator.get_Current();
                    this.BindValue(binder, node);
                }
            }
            finally
            {
                if (iterator != null)
                {
                    ((IDisposable)iterator).Dispose();
                }
            }
        }

        /// <summary>
        /// Descends through nodes whose LR() is non-null and binds only the nodes below them. A
        /// leaf for which binder.b returns a value gets a new ExpressionField wrapping that value,
        /// passed with the leaf to Pt on its Lk().
        /// </summary>
        private void BindValue(ValueBinder binder, IQueryNode node)
        {
            if (node.LR() != null)
            {
                ItemEnumerator<ITreeNode> iterator = node.LR().M();
                try
                {
                    while (iterator.MoveNext())
                    {
                        IQueryNode element = iterator.get_Current();
                        this.BindValue(binder, element);
                    }
                    // Nodes with an LR() list are never bound themselves, only their elements.
                    return;
                }
                finally
                {
                    if (iterator != null)
                    {
                        ((IDisposable)iterator).Dispose();
                    }
                }
            }
            var sqlValue = binder.b(node);
            if (sqlValue != null)
            {
                node.Lk().Pt((ITreeNode)node, new ExpressionField(new SqlValueExpression(sqlValue), node.Lk(), node.UD()));
            }
        }

        /// <summary>
        /// One shared value for the matched-key dictionaries, which only test key presence.
        /// </summary>
        private static object present = new object();
        /// <summary>
        /// Static fields of a generic class are separate for each TCursor, so numbering restarts
        /// per cursor type; the number only labels debug log lines.
        /// </summary>
        private static int tableCounter = 0;
        /// <summary>
        /// Tunes how many pages LoadPage reads per block from elapsed time between loads and the
        /// rows each load produced. It grows the block when the per-row time trend is improving and
        /// shrinks it when both the trend and its change rise.
        /// </summary>
        private sealed class CycleMeter
        {
            /// <summary>
            /// ticks[1] is the latest timestamp and ticks[0] the one before, in DateTime ticks.
            /// </summary>
            private long[] ticks;
            private float[] timePerRow;
            private float[] rateChange;
            /// <summary>
            /// Difference of the last two rate changes, negated when the row count fell.
            /// </summary>
            private float acceleration;
            private int step;
            private int pagesPerBlock;
            private int treatedRows;
            private int rowDelta;
            private int tableId;
            private int cycles;
            /// <summary>
            /// Only read for the debug log line.
            /// </summary>
            private float GetTimePerRow()
            {
                float result = this.timePerRow[1];
                return result;
            }
            private float GetRateChange()
            {
                float result = this.rateChange[1];
                return result;
            }
            private float GetAcceleration()
            {
                float result = this.acceleration;
                return result;
            }
            /// <summary>
            /// Marks the start of a load; UpdateRates measures from this timestamp to the next
            /// load.
            /// </summary>
            public void RecordCycle(int pages)
            {
                this.ticks[1] = DateTime.Now.Ticks;
                this.cycles++;
                this.pagesPerBlock = pages;
            }
            /// <summary>
            /// Replaces the count set in RecordCycle with the final pages, including any extra
            /// blocks added on the first load.
            /// </summary>
            public void SetPending(int pages)
            {
                this.pagesPerBlock = pages;
            }
            /// <summary>
            /// Time per row is the elapsed time divided by the rows of the last load. Rate change
            /// is the change in time per row divided by the change in row count. Both divisors fall
            /// back to 1000000 when zero, which keeps them nonzero.
            /// </summary>
            public void UpdateRates()
            {
                this.ticks[0] = this.ticks[1];
                this.ticks[1] = DateTime.Now.Ticks;
                this.timePerRow[0] = this.timePerRow[1];
                this.timePerRow[1] = (float)(this.ticks[1] - this.ticks[0]) / (float)((this.treatedRows != 0) ? this.treatedRows : 1000000);
                this.rateChange[0] = this.rateChange[1];
                this.rateChange[1] = (this.timePerRow[1] - this.timePerRow[0]) / (float)((this.rowDelta != 0) ? this.rowDelta : 1000000);
                this.acceleration = (this.rateChange[1] - this.rateChange[0]) * (float)((this.rowDelta < 0) ? -1 : 1);
            }
            /// <summary>
            /// For example, loads of 200 then 150 rows leave rowDelta -50 and treatedRows 150.
            /// </summary>
            public void SetCountDelta(int rows)
            {
                this.rowDelta = rows - this.treatedRows;
                this.treatedRows = rows;
            }
            /// <summary>
            /// Returns the next pages per block. With the default step of 2, negative acceleration,
            /// or positive acceleration with a falling rate, adds 4. Both positive subtracts 2 only
            /// when pages exceeds 2, so 3 becomes 1 but 2 stays 2. Anything else leaves the value
            /// unchanged.
            /// </summary>
            public int LogCycle()
            {
                int pages = this.pagesPerBlock;
                float change = this.GetRateChange();
                float accel = this.GetAcceleration();
                if (accel < 0f || (accel > 0f && change < 0f))
                {
                    pages += this.step * 2;
                }
                else
                {
                    if (accel > 0f && change > 0f)
                    {
                        if (pages > this.step)
                        {
                            pages -= this.step;
                        }
                    }
                }
                if (DebugLog.Ec())
                {
                    string text = string.Format("[table:{0}; cycle:{1}] time_per_row={2}, treated_rows={3}, new_pages_per_block={4}", this.tableId, this.cycles, this.GetTimePerRow(), this.treatedRows, pages);
                    DebugLog.r("Joining:" + text);
                }
                int result = pages;
                return result;
            }
            private static int defaultStep = 2;
            public CycleMeter()
            {
                this.ticks = new long[2];
                this.timePerRow = new float[2];
                this.rateChange = new float[2];
                this.step = JoinCursor<TCursor>.CycleMeter.defaultStep;
                this.treatedRows = 0;
                this.rowDelta = 0;
                // Each meter takes the next number from the shared counter; it only appears in
                // debug logging.
                this.tableId = (JoinCursor<TCursor>.tableCounter += 1);
            }
        }
        /// <summary>
        /// Index last passed to FetchRow; reset to 0 by Rewind.
        /// </summary>
        private int rowNumber;
        private TCursor cursor;
        private int batchSize;
        private SqlTable table;
        private bool needsExpansion;
        /// <summary>
        /// True when the last ReadRows stopped before exhausting the head's table; the next call
        /// continues without rewinding.
        /// </summary>
        private bool stoppedEarly;
        private ItemList<IQueryNode> havingExtraNodes;
        private ItemList<IQueryNode> groupByExtraNodes;
        private int visibleColumnCount;
        private ItemList<INodeList> resultRows;
        /// <summary>
        /// True on the head when every later stage is a join stage, so ReadRows iterates over their
        /// pages.
        /// </summary>
        private bool streamNextStage;
        /// <summary>
        /// Requests one all-null projected row in FlushGroups; cleared after its first use.
        /// </summary>
        private bool needsEmptyRow;
        private int rowsRemaining;
        private int limit;
        private int offset;
        /// <summary>
        /// When true, the buffer never counts as full and ReadRows also gathers the outer-join-only
        /// rows.
        /// </summary>
        private bool collectAll;
        /// <summary>
        /// Set by FetchPage; true on the first page, which starts the head from the top.
        /// </summary>
        private bool restart;
        private JoinType joinType;
        /// <summary>
        /// Null means every pair of rows joins.
        /// </summary>
        private IQueryNode joinCondition;
        /// <summary>
        /// Keyed by Uk() of outer rows; exists only for LEFT, FULL and LEFT_ANTI until
        /// ReadUnmatchedLeft runs.
        /// </summary>
        private Dictionary<int, object> matchedLeftKeys;
        /// <summary>
        /// Keyed by Uk() of inner rows; exists only for RIGHT and FULL until ReadUnmatchedRight
        /// runs.
        /// </summary>
        private Dictionary<int, object> matchedRightKeys;
        private PendingRows unmatchedLeftRows;
        private int bufferSize;
        /// <summary>
        /// True between opening the cursor and the first NextRow read, so Rewind can skip
        /// reopening.
        /// </summary>
        private bool freshlyOpened;
        private PageMap<IColumnNode, PageValue> pageMap;
        private ColumnInfo[] tableColumns;
        private ColumnInfo[] outerColumns;
        private ItemList<IQueryNode> selectNodes;
        private IQueryNode havingNode;
        private IQueryNode groupByNode;
        private int tableColumnCount;
        private int outerColumnCount;
        private IJoinPlanner nextStage;
        /// <summary>
        /// Created by PrepareSelect when grouping, sorting or LN() nodes are present; ProjectRows
        /// registers entries in it and FlushGroups emits them.
        /// </summary>
        private IRowMap groupRows;
        /// <summary>
        /// Exists only when there is a GROUP BY node; ApplyGroupBy fills it and clears it again on
        /// every call.
        /// </summary>
        private IKeyedCollection<INodeCollection, INodeList> groupedRows;
        /// <summary>
        /// Cache for BuildColumnInfo, filled on first use.
        /// </summary>
        private ColumnInfo[] resultColumns;
        /// <summary>
        /// When non-null, NextRow and Rewind use this buffered page instead of the cursor.
        /// </summary>
        private PageBatch pageBatch;
        private CycleMeter cycleMeter;
        private IQueryPlanner planner;
    }
}
