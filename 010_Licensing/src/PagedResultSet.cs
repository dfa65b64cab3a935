/*
 * Serves query results one page of property-bag rows at a time, with a cursor (rowIndex) inside
 * the current page and a running rowOffset so that GetRowPosition gives the absolute position.
 * Next walks the page. At its end, LoadNextPage takes the next page from the page cache or pulls
 * it from the IQueryCursor through FetchNextPage, which also notifies the next-page watchers.
 * BuildColumnMap reruns for each fetched page because ReadColumnValue locates every column through
 * columnBindings. Close clears the paging state, releases any open stream and shuts down the page
 * source.
 */
namespace Licensing
{
    using System;
    using EvdeFen.Sql;

    internal class PagedResultSet : ResultSetBase, INextPageWatcher, IPageResult
    {
        /// <summary>
        /// Data type codes compared with the dataType argument and with ColumnInfo.GetDataType() in
        /// ReadColumnValue. BinaryStreamType is matched against GetBinaryDataType().
        /// </summary>
        private const int TypeBinary = 1;
        private const int TypeDate = 5;
        private const int TypeDateTime = 6;
        private const int TypeString = 16;
        private const int TypeTime = 17;
        private const int BinaryStreamType = 3;

        /// <summary>
        /// Rows of the current page only. rowIndex indexes into this list, and rowOffset counts the
        /// rows of pages already passed.
        /// </summary>
        private ColumnList<IPropertyBag> rows;
        private IQueryCursor pageSource;
        /// <summary>
        /// One binding per statement column, in the same order as base.Q.GetColumns().
        /// BuildColumnMap builds it, and a cached page restores it together with its rows.
        /// </summary>
        private ColumnBinding[] columnBindings;
        /// <summary>
        /// Created only by PrepareCache when ignoreErrors is set. While it is null, LoadNextPage
        /// clears the previous page instead of keeping it.
        /// </summary>
        private PageCacheManager pageCache;
        private bool aliasLookupDisabled;
        private bool useTableAlias;
        private bool traceCursor;
        private ByteSink openStream;
        /// <summary>
        /// Cache for binary values read by ReadBinaryValue, tied to the absolute row position in
        /// cachedRowIndex. ReleaseStream resets it.
        /// </summary>
        private int cachedRowIndex;
        private int cachedColumnIndex;
        private object[] cachedValues;
        private bool ignoreErrors;
        private IPropertyBag currentRecord;
        /// <summary>
        /// Stays -1 until SetRowsAffected is called. Close puts it back to -1.
        /// </summary>
        private int rowsAffected = -1;
        private int rowOffset = 0;
        /// <summary>
        /// -1 disables the limit. Otherwise, string reads of non-key columns at or beyond this
        /// absolute position return placeholder text (see ReadColumnValue).
        /// </summary>
        private int trialRowLimit = -1;
        /// <summary>
        /// -1 means the cursor is before the first row of the page, and ReadColumnValue refuses to
        /// read in that state.
        /// </summary>
        protected internal int rowIndex = -1;
        /// <summary>
        /// Index of the current page. Without a cache, only page 0 can be rewound to.
        /// </summary>
        private int pageIndex = 0;
        protected internal ColumnList<INextPageWatcher> nextPageWatchers = new ColumnList<INextPageWatcher>();
        /// <summary>
        /// When true, BuildColumnMap looks up and builds column names qualified by table.
        /// </summary>
        private bool qualifyColumns = false;

        public PagedResultSet()
        {
        }

        /// <summary>
        /// Wraps an already loaded row list. The constructor sets the alias settings before the
        /// column map is built.
        /// </summary>
        public PagedResultSet(ColumnList<IPropertyBag> rows, SqlStatement statement, HiveConnection connection, CommandExecutor executor)
            : this(statement, connection, executor)
        {
            this.rows = rows;
            this.rowsAffected = -1;
            this.aliasLookupDisabled = false;
            this.useTableAlias = true;
            // Must follow the assignment of rows, since BuildColumnMap reads its name-to-position
            // table from the first row.
            this.BuildColumnMap();
        }

        public PagedResultSet(SqlStatement statement, HiveConnection connection, CommandExecutor executor)
            : base(statement, connection, executor)
        {
            // The trial limit is taken from connection.retryCount. With no connection, the limit
            // stays off at -1.
            this.trialRowLimit = connection == null ? -1 : connection.retryCount;
            this.cachedRowIndex = -1;
            this.cachedColumnIndex = -1;
            this.traceCursor = false;
        }

        /// <summary>
        /// Builds the column map. When errors are ignored, it also starts a page cache seeded with
        /// the current page, so that MoveToFirstPage and Absolute(-1) can return to it. Call it
        /// after the rows and the Set options are in place.
        /// </summary>
        public void PrepareCache()
        {
            this.BuildColumnMap();
            if (base.m != null)
            {
                if (this.ignoreErrors)
                {
                    this.pageCache = new PageCacheManager();
                    this.pageCache.AddPage(new CachedPage(this.columnBindings, this.rows));
                }

                // Cursor tracing needs a verbosity of 5 or more and a log file for which
                // ExpressionUtil.qV returns false.
                this.traceCursor = base.m.GetVerbosity() >= 5 && !ExpressionUtil.qV(base.m.GetLogFile());
            }
        }

        public void SetPageSource(IQueryCursor source)
        {
            this.pageSource = source;
        }

        public void SetRowsAffected(int count)
        {
            this.rowsAffected = count;
        }

        public void SetIgnoreErrors(bool value)
        {
            this.ignoreErrors = value;
        }

        public void SetAliasLookupDisabled(bool value)
        {
            this.aliasLookupDisabled = value;
        }

        public void SetUseTableAlias(bool value)
        {
            this.useTableAlias = value;
        }

        public void SetQualifyColumns(bool value)
        {
            this.qualifyColumns = value;
        }

        public void SetCurrentRecord(IPropertyBag record)
        {
            this.currentRecord = record;
        }

        internal IQueryCursor GetPageSource()
        {
            IQueryCursor source = this.pageSource;
            return source;
        }

        /// <summary>
        /// Null watchers and watchers already registered are ignored, so each watcher gets one call
        /// per page event.
        /// </summary>
        public override void AddNextPageWatcher(INextPageWatcher watcher)
        {
            if (watcher != null && !this.nextPageWatchers.Contains(watcher))
            {
                this.nextPageWatchers.Add(watcher);
            }
        }

        /// <summary>
        /// Moves back only within the current page. At rowIndex 0, or with no rows, it returns
        /// false instead of going to an earlier page.
        /// </summary>
        public override bool Previous()
        {
            bool moved;
            if (this.rows == null)
            {
                moved = false;
            }
            else if (this.rowIndex > 0)
            {
                this.rowIndex--;
                moved = true;
            }
            else
            {
                moved = false;
            }

            return moved;
        }

        /// <summary>
        /// Advances within the page while rowIndex is below rows.K() minus one. Otherwise it defers
        /// to LoadNextPage, which sets rowIndex to 0 of the new page. With rows null it returns
        /// false without fetching.
        /// </summary>
        public override bool Next()
        {
            int count;
            bool moved;
            if (this.traceCursor)
            {
                count = this.rows == null ? 0 : this.rows.K();
                // Logged before the move, so at the start, when rowIndex is -1, the message reads
                // "0 of N".
                base.m.LogMessage("QueryRS.Cursor: " + (this.rowIndex + 1) + " of " + count, 6);
            }

            if (this.rows == null)
            {
                moved = false;
            }
            else if (this.rowIndex < this.rows.K() - 1)
            {
                this.rowIndex++;
                moved = true;
            }
            else
            {
                moved = this.LoadNextPage();
            }

            return moved;
        }

        /// <summary>
        /// Positions by absolute row number, but only inside the loaded page: index minus rowOffset
        /// must lie between -1 and rows.K() minus one. For example, rowOffset 100 and index 105 set
        /// rowIndex 5. Index -1 rewinds, to the first cached page when a cache holds pages,
        /// otherwise only while still on page 0.
        /// </summary>
        public override bool Absolute(int index)
        {
            int pageRow;
            if (this.pageCache != null && index == -1 && this.pageCache.GetPageCount() > 0)
            {
                return this.MoveToFirstPage();
            }

            if (index == -1)
            {
                if (this.pageIndex > 0)
                {
                    // Without a cache, earlier pages are no longer held, so rewinding from a later
                    // page returns false.
                    return false;
                }

                this.pageIndex = 0;
                this.rowOffset = 0;
                this.rowIndex = -1;
            }

            pageRow = index - this.rowOffset;
            if (pageRow >= -1 && pageRow < this.rows.K())
            {
                this.rowIndex = pageRow;
                return true;
            }

            // A target outside the loaded page throws a LogException.
            string source = "QueryResultSet";
            string format = "Index out of range: The index must be between 1 and {0}.";
            object[] args = new object[2];
            args[0] = 0;
            args[1] = this.rows.K();
            throw new LogException(source, Localizer.T(format, args));
        }

        /// <summary>
        /// Drops the page data and the cache and resets the cursor to before the first row. It then
        /// releases any open binary stream and shuts down the page source before the base close.
        /// </summary>
        public override void Close()
        {
            this.columnBindings = null;
            this.rows = null;
            this.rowIndex = -1;
            this.rowOffset = 0;
            this.pageCache = null;
            this.pageIndex = 0;
            this.rowsAffected = -1;
            this.ReleaseStream();
            if (this.pageSource != null)
            {
                this.pageSource.Shutdown();
            }

            base.Close();
        }

        /// <summary>
        /// Rows of earlier pages plus the index within this page. For example, rowOffset 200 and
        /// rowIndex 3 give 203, and before the first row of page 0 it gives -1.
        /// </summary>
        public override int GetRowPosition()
        {
            int position = this.rowOffset + this.rowIndex;
            return position;
        }

        /// <summary>
        /// Uses the empty constructor and then CopyStateTo, so the clone gets its own row list but
        /// shares the column bindings and the page cache.
        /// </summary>
        public override ResultSetBase CreateClone()
        {
            PagedResultSet clone = new PagedResultSet();
            this.CopyStateTo(clone);
            ResultSetBase result = clone;
            return result;
        }

        public override int GetRowsAffected()
        {
            int count = this.rowsAffected;
            return count;
        }

        /// <summary>
        /// As an INextPageWatcher itself, this result set relays page events it receives to each of
        /// its own watchers, in registration order.
        /// </summary>
        public void OnNextPage(object page)
        {
            for (int i = 0; i < this.nextPageWatchers.K(); i++)
            {
                this.nextPageWatchers.LN(i).OnNextPage(page);
            }
        }

        public void OnPageEnd(PageInfo info)
        {
            for (int i = 0; i < this.nextPageWatchers.K(); i++)
            {
                this.nextPageWatchers.LN(i).OnPageEnd(info);
            }
        }

        /// <summary>
        /// Same range rule as Absolute, but relative to the current page: -1 up to GetRowsInPage()
        /// minus one. Out of range returns false instead of throwing.
        /// </summary>
        public bool SetIndexWithinPage(int index)
        {
            bool done;
            if (index >= -1 && index < this.GetRowsInPage())
            {
                this.rowIndex = index;
                done = true;
            }
            else
            {
                done = false;
            }

            return done;
        }

        /// <summary>
        /// Has no effect when no page cache exists, that is, when PrepareCache ran without
        /// ignoreErrors.
        /// </summary>
        public void SetCacheSize(int size)
        {
            if (this.pageCache != null)
            {
                this.pageCache.SetMaxPageCount(size);
            }
        }

        /// <summary>
        /// Reports 0 when there is no cache.
        /// </summary>
        public int GetCacheSize()
        {
            int size;
            if (this.pageCache != null)
            {
                size = this.pageCache.GetMaxPageCount();
            }
            else
            {
                size = 0;
            }

            return size;
        }

        public int GetRowsInPage()
        {
            int count;
            if (this.rows != null)
            {
                count = this.rows.K();
            }
            else
            {
                count = 0;
            }

            return count;
        }

        /// <summary>
        /// Restores page 0 and its bindings from the cache, but only when the cache reports an
        /// eviction index of 0. The cursor is left before the first row, with rowOffset 0.
        /// </summary>
        public bool MoveToFirstPage()
        {
            CachedPage page;
            bool moved;
            if (this.pageCache != null && this.pageCache.GetEvictionIndex() == 0)
            {
                page = (CachedPage)this.pageCache.GetPage(0);
                this.columnBindings = page.columnBindings;
                this.rows = page.pageRows;
                this.pageIndex = 0;
                this.rowOffset = 0;
                this.rowIndex = -1;
                moved = true;
            }
            else
            {
                moved = false;
            }

            return moved;
        }

        /// <summary>
        /// Skips the rest of the current page and loads the following one by the same path that
        /// Next uses at a page end.
        /// </summary>
        public bool NextPage()
        {
            bool loaded = this.LoadNextPage();
            return loaded;
        }

        public bool IsPagingSupport()
        {
            bool supported = true;
            return supported;
        }

        /// <summary>
        /// Replaces the limit taken from the connection. -1 turns it off.
        /// </summary>
        public void SetTrialRowLimit(int limit)
        {
            this.trialRowLimit = limit;
        }

        /// <summary>
        /// Copies the counts, cursor, offset and page index. The clone gets a fresh ColumnList
        /// passed the current rows through Y, while columnBindings and pageCache stay shared
        /// references.
        /// </summary>
        protected internal override void CopyStateTo(ResultSetBase target)
        {
            PagedResultSet copy = (PagedResultSet)target;
            copy.rowsAffected = this.rowsAffected;
            copy.rows = new ColumnList<IPropertyBag>();
            copy.rows.Y(this.rows);
            copy.columnBindings = this.columnBindings;
            copy.rowIndex = this.rowIndex;
            copy.rowOffset = this.rowOffset;
            copy.pageCache = this.pageCache;
            copy.pageIndex = this.pageIndex;
            base.CopyStateTo(target);
        }

        /// <summary>
        /// Reads one column of the current row and converts it to dataType. The raw text comes from
        /// the trial placeholder, the mapped position in the row's value list, or the bound
        /// expression. Extra columns are read from currentRecord instead. A formula or SQL constant
        /// may then replace the text. Binary stream columns go to ReadBinaryValue, and temporal
        /// columns are parsed or reformatted. Conversion failures give null when J(dataType) is
        /// true and are rethrown otherwise.
        /// </summary>
        protected internal override object ReadColumnValue(int column, int dataType, int options)
        {
            SqlColumn sqlColumn;
            SqlColumnMeta meta;
            ColumnBinding binding;
            int index;
            string text;
            IPropertyBag record;
            System.Collections.ArrayList values;
            int returnType;
            IFunction function;
            object evaluated;
            ColumnInfo info;
            IColumnResolverFactory resolver;
            int sourceType;
            DateTimeValue dateValue;
            string pattern;
            object converted;
            bool independentTime;
            string message;
            // rowIndex -1 means Next has not yet moved onto a row, so there is nothing to read.
            if (this.rowIndex == -1)
            {
                throw new LogException("CBaseResultSet", Localizer.T("You must iterate through the result set and check for the next row before reading from it.", new object[0]));
            }

            sqlColumn = base.Q.GetColumns().Get(column);
            meta = sqlColumn.GetMetadata();
            // Missing metadata, no page, or an empty slot at the current row yields null.
            if (meta == null || this.rows == null || this.rows.LN(this.rowIndex) == null)
            {
                return null;
            }

            binding = this.columnBindings[column];
            index = binding.columnIndex;
            text = null;
            // -2 marks an extra column (see BuildColumnMap). Its value comes from currentRecord by
            // the expression's U and skips all conversion.
            if (-2 == index)
            {
                return this.currentRecord.OH(binding.columnExpression.U);
            }

            record = this.rows.LN(this.rowIndex);
            // The trial rule applies only to string reads of non-key columns at absolute positions
            // from trialRowLimit onward.
            if (this.trialRowLimit != -1 && this.GetRowPosition() >= this.trialRowLimit && dataType == TypeString && !meta.GetInfo().GetIsKey())
            {
                text = "N/A-Trial Version";
                // The placeholder is cut to fit the column: a column size of 10 gives its first 9
                // characters.
                if (meta.GetInfo().GetColumnSize() < "N/A-Trial Version".Length)
                {
                    text = "N/A-Trial Version".Substring(0, meta.GetInfo().GetColumnSize() - 1);
                }
            }
            else if (index > -1)
            {
                // For a mapped column, the text is read at the bound position. A value list
                // shorter than that leaves text null.
                values = ((ValueArgs)record).GetList();
                if (values.Count > index)
                {
                    text = (string)values[index];
                }
            }
            else if (!record.OS())
            {
                // For an unmapped column, when record.OS() is false, the text comes from F().yw
                // applied to the bound column expression.
                text = ((ValueArgs)record).F().yw(binding.columnExpression, true);
            }

            // A formula overrides the raw text. If its function's return type equals dataType, the
            // evaluated object is returned unchanged. Otherwise it is turned into text through
            // base.b.ql and converted below. Without a function, returnType stays -99.
            if (meta.Formula != null && meta.EvaluateFormula)
            {
                try
                {
                    returnType = -99;
                    function = meta.Formula.GetFunction();
                    if (function != null)
                    {
                        returnType = meta.Formula.GetFunction().GetReturnDataType();
                    }

                    evaluated = meta.Formula.Evaluate(record);
                    if (returnType == dataType)
                    {
                        return evaluated;
                    }

                    text = base.b.ql(evaluated);
                }
                catch (Exception ex)
                {
                    throw new LogException(string.Empty, ExceptionText.e(ex), ex);
                }
            }
            else if (meta.SqlConstant != null && meta.EvaluateConstant)
            {
                // An evaluated SQL constant replaces the text with its string value.
                text = meta.SqlConstant.GetValueAsString((string)null);
            }

            info = meta.GetInfo();
            if (dataType == TypeBinary)
            {
                // Binary stream columns go through ReadBinaryValue only when base.d yields a
                // resolver factory. Otherwise they fall through to the general conversion.
                if (info.GetDataType() == TypeBinary && info.GetBinaryDataType() == BinaryStreamType)
                {
                    resolver = base.d == null ? null : base.d.i();
                    if (resolver != null)
                    {
                        return this.ReadBinaryValue(resolver, info, column, text);
                    }
                }
            }

            try
            {
                // String reads of temporal columns are parsed and written back as text. Date gives
                // yyyy-MM-dd. Time gives HH:mm:ss, with .fff added when VJ() is positive.
                if (dataType == TypeString)
                {
                    if (info != null)
                    {
                        sourceType = info.GetDataType();
                        if (sourceType == TypeDateTime)
                        {
                            // DateTime columns flagged useIndependentTime in their extra info are
                            // parsed with base.b.n instead of base.b.h.
                            if (ExpressionUtil.qn(info.GetExtraInfo("useIndependentTime"), false))
                            {
                                dateValue = (DateTimeValue)base.b.n(text, sourceType, options, false);
                                return ValueConverter2.ql(dateValue);
                            }

                            dateValue = (DateTimeValue)base.b.h(text, sourceType, options);
                            return ValueConverter2.ql(dateValue);
                        }

                        if (sourceType == TypeDate)
                        {
                            dateValue = (DateTimeValue)base.b.h(text, sourceType, options);
                            return ValueConverter2.n((object)dateValue, "yyyy-MM-dd");
                        }

                        if (sourceType == TypeTime)
                        {
                            dateValue = (DateTimeValue)base.b.h(text, sourceType, options);
                            if (dateValue != null && dateValue.VJ() > 0)
                            {
                                pattern = "HH:mm:ss.fff";
                            }
                            else
                            {
                                pattern = "HH:mm:ss";
                            }

                            return ValueConverter2.n((object)dateValue, pattern);
                        }

                        // For binary source columns, the raw text is returned unchanged.
                        if (sourceType == TypeBinary)
                        {
                            return text;
                        }

                        converted = base.b.h(text, sourceType, options);
                        return ValueConverter2.ql(converted);
                    }
                }
                else if (dataType == TypeDateTime || dataType == TypeDate || dataType == TypeTime)
                {
                    if (info != null)
                    {
                        // Non-empty text is parsed. Independent-time datetime columns use
                        // base.b.n, while date or datetime sources, or time targets, use base.b.h.
                        if (text != null && !text.Equals(string.Empty))
                        {
                            sourceType = info.GetDataType();
                            independentTime = false;
                            if (sourceType == TypeDateTime)
                            {
                                independentTime = ExpressionUtil.qn(info.GetExtraInfo("useIndependentTime"), false);
                            }

                            if (independentTime)
                            {
                                return base.b.n(text, sourceType, options, false);
                            }

                            if (sourceType == TypeDate || sourceType == TypeDateTime || dataType == TypeTime)
                            {
                                return base.b.h(text, sourceType, options);
                            }
                        }
                        else if (base.m != null && base.m.GetBooleanProperty("MinimumDateTime", false))
                        {
                            // Null or empty text: the MinimumDateTime property forces year 1,
                            // 00:00. Otherwise nullable columns give null and non-nullable ones
                            // the same minimum value.
                            return new DateTimeValue(1, 1, 1, 0, 0, 0, 0);
                        }
                        else if (info.GetIsNullable())
                        {
                            return null;
                        }
                        else
                        {
                            return new DateTimeValue(1, 1, 1, 0, 0, 0, 0);
                        }
                    }
                }

                // Every remaining case, including a temporal target whose source matched none of
                // the branches, uses the generic conversion to dataType.
                return base.b.h(text, dataType, options);
            }
            catch (Exception ex)
            {
                // info was read before the try, so it is available for naming the column here.
                message = "Error obtaining value for column '" + info.GetColumnName() + "': " + ExpressionUtil.ln(ex);
                // When J(dataType) is true, the failure is logged at level 0 (if base.m exists)
                // and null is returned. Otherwise it is wrapped in a LogException.
                if (this.J(dataType))
                {
                    if (base.m != null)
                    {
                        base.m.LogMessage(message, 0);
                    }

                    return null;
                }

                throw new LogException(string.Empty, message, ex);
            }
        }

        internal ColumnList<IPropertyBag> GetRows()
        {
            ColumnList<IPropertyBag> result = this.rows;
            return result;
        }

        /// <summary>
        /// Replaces the page without rebuilding columnBindings, so call BuildColumnMap when the
        /// column layout can differ.
        /// </summary>
        internal void SetRows(ColumnList<IPropertyBag> rows)
        {
            this.rows = rows;
        }

        /// <summary>
        /// Counts only the current page, not the whole result.
        /// </summary>
        public override int GetRowCount()
        {
            int count = this.rows == null ? 0 : this.rows.K();
            return count;
        }

        /// <summary>
        /// Builds one ColumnBinding per statement column. Extra columns get -2 and an expression on
        /// their original name. When OS() holds for the first row, other columns are looked up in
        /// its name table, with a table-qualified key only when qualifyColumns is on, alias lookup
        /// is enabled and there is no formula. Unmatched columns get -1. Without that table, each
        /// binding gets -1 and an expression on the optionally qualified name.
        /// </summary>
        protected internal void BuildColumnMap()
        {
            System.Collections.Hashtable positions = null;
            ColumnBinding binding;
            SqlColumnMeta meta;
            string key;
            string tableName;
            object position;
            string name;
            SqlTable table;
            if (this.rows != null && this.rows.K() > 0 && ((ValueArgs)this.rows.LN(0)).OS())
            {
                positions = ((ValueArgs)this.rows.LN(0)).GetTable();
            }

            if (base.Q == null)
            {
                // Without base.Q there are no columns, so the binding array is empty.
                this.columnBindings = new ColumnBinding[0];
            }
            else
            {
                this.columnBindings = new ColumnBinding[base.Q.GetColumns().Size()];
                for (int i = 0; i < base.Q.GetColumns().Size(); i++)
                {
                    binding = new ColumnBinding();
                    meta = base.Q.GetColumns().Get(i).GetMetadata();
                    if (meta.IsExtraColumn)
                    {
                        binding.columnIndex = -2;
                        binding.columnExpression = NameCheck.ME(meta.OriginalName);
                    }
                    else
                    {
                        if (positions != null && meta.OriginalName != null)
                        {
                            if (this.aliasLookupDisabled || !this.qualifyColumns || meta.Formula != null)
                            {
                                key = meta.OriginalName.ToLower();
                            }
                            else
                            {
                                tableName = this.useTableAlias ?
                                    meta.GetInfo().GetTableAlias() :
                                    meta.GetInfo().GetTableName();
                                // For example, table alias T1 and column Name give the key
                                // t1.name.
                                key = (tableName + "." + meta.OriginalName).ToLower();
                            }

                            position = null;
                            // The lower-cased key is tried first, then the original spelling.
                            if (positions.ContainsKey(key))
                            {
                                position = positions[key];
                            }
                            else if (positions.ContainsKey(meta.OriginalName))
                            {
                                position = positions[meta.OriginalName];
                            }

                            if (position != null)
                            {
                                binding.columnIndex = (int)position;
                            }
                            else
                            {
                                binding.columnIndex = -1;
                            }
                        }
                        else
                        {
                            binding.columnIndex = -1;
                            if (this.qualifyColumns)
                            {
                                // The table name comes from the column info, or from
                                // base.Q.GetTable() when the info has none.
                                tableName = meta.GetInfo().GetTableName();
                                if (tableName == null)
                                {
                                    table = base.Q.GetTable();
                                    if (table != null)
                                    {
                                        tableName = table.GetName();
                                    }
                                }

                                name = tableName + "." + meta.OriginalName;
                            }
                            else
                            {
                                name = meta.OriginalName;
                            }

                            if (name != null)
                            {
                                name = ExpressionUtil.qt(name, true);
                                // If NameCheck.ME gives null for the prepared name, OriginalName
                                // itself is rewritten through ExpressionUtil.qs and used instead.
                                // This changes the shared column metadata.
                                if (meta != null && (binding.columnExpression = NameCheck.ME(name)) == null)
                                {
                                    meta.OriginalName = ExpressionUtil.qs(meta.OriginalName);
                                    binding.columnExpression = NameCheck.ME(meta.OriginalName);
                                }
                            }
                        }
                    }

                    this.columnBindings[i] = binding;
                }
            }
        }

        /// <summary>
        /// Advances pageIndex first. A page already in the cache is served from it. Otherwise one
        /// is fetched: null ends the data, and an empty page is skipped by recursing. A real page
        /// adds the previous page's row count to rowOffset, rebuilds the column map and is cached
        /// when caching is on. For example, after a 50-row page at offset 0, the next page starts
        /// at offset 50.
        /// </summary>
        private bool LoadNextPage()
        {
            this.pageIndex++;
            CachedPage page;
            int previousCount;
            ColumnList<IPropertyBag> nextRows;
            bool loaded;
            if (this.pageCache != null && this.pageIndex < this.pageCache.GetPageCount())
            {
                page = (CachedPage)this.pageCache.GetPage(this.pageIndex);
                this.columnBindings = page.columnBindings;
                this.rows = page.pageRows;
                this.rowIndex = 0;
                loaded = true;
            }
            else
            {
                // Counted before Clear, because without a cache the same list is cleared and its
                // size feeds rowOffset.
                previousCount = this.rows == null ? 0 : this.rows.K();
                if (this.rows != null && this.pageCache == null)
                {
                    this.rows.Clear();
                }

                nextRows = this.FetchNextPage();
                if (nextRows == null)
                {
                    // End of data: an empty page with rowIndex 0, and false so that Next stops.
                    this.rows = new ColumnList<IPropertyBag>();
                    this.rowIndex = 0;
                    loaded = false;
                }
                else if (nextRows.K() == 0)
                {
                    // An empty page is skipped, and pageIndex advances again in the recursive
                    // call.
                    loaded = this.LoadNextPage();
                }
                else
                {
                    this.rowOffset += previousCount;
                    this.rows = nextRows;
                    this.BuildColumnMap();
                    this.rowIndex = 0;
                    if (this.pageCache != null)
                    {
                        this.pageCache.AddPage(new CachedPage(this.columnBindings, this.rows));
                    }

                    loaded = true;
                }
            }

            return loaded;
        }

        /// <summary>
        /// Returns null when there is no page source or TryNextQuery returns false. Otherwise it
        /// reads a page with ReadWithFallback and passes this result set to each watcher's
        /// OnNextPage. Failures are logged at level 0 and rethrown as LogException.
        /// </summary>
        private ColumnList<IPropertyBag> FetchNextPage()
        {
            ColumnList<IPropertyBag> page;
            if (this.pageSource == null)
            {
                return null;
            }

            try
            {
                if (!this.pageSource.TryNextQuery())
                {
                    return null;
                }

                page = this.pageSource.ReadWithFallback();
                for (int i = 0; i < this.nextPageWatchers.K(); i++)
                {
                    this.nextPageWatchers.LN(i).OnNextPage(this);
                }

                return page;
            }
            catch (Exception ex)
            {
                base.m.LogMessage("Error: " + ExpressionUtil.ln(ex), 0);
                throw new LogException(string.Empty, ExceptionText.e(ex), ex);
            }
        }

        /// <summary>
        /// Resolves a binary stream column at most once per row. The cache array is recreated
        /// whenever the absolute row position changes, and a cached byte array or DBNull marker is
        /// returned without calling the resolver. Otherwise resolver.j gets the text as Value. The
        /// ByteSink it returns is read through Df into a MemoryStream, up to 1024 bytes per call
        /// while Df returns a positive count, and then Om is called.
        /// </summary>
        private object ReadBinaryValue(IColumnResolverFactory resolver, ColumnInfo info, int column, string text)
        {
            object value;
            IPropertyBag arguments;
            System.IO.MemoryStream buffer;
            ByteSink sink;
            byte[] chunk;
            int read;
            if (this.cachedValues == null || this.cachedRowIndex != this.GetRowPosition())
            {
                this.cachedValues = new object[this.GetColumnCount()];
            }
            else
            {
                value = this.cachedValues[column];
                if (value is byte[])
                {
                    return value;
                }

                if (value == (object)DBNull.Value)
                {
                    return null;
                }
            }

            arguments = RowFactory.Y();
            arguments.Lm("Value", text);
            value = resolver.j(base.m, info, arguments);
            this.cachedRowIndex = this.GetRowPosition();
            this.cachedColumnIndex = column;
            if (value != null)
            {
                buffer = new System.IO.MemoryStream();
                sink = (ByteSink)value;
                chunk = new byte[1024];
                while ((read = sink.Df(chunk, 0, 1024)) > 0)
                {
                    buffer.Write(chunk, 0, read);
                }

                sink.Om();
                value = buffer.ToArray();
            }

            // A null result is stored as DBNull.Value, so a repeated read of the same column
            // returns null without resolving again.
            this.cachedValues[column] = value == null ? DBNull.Value : value;
            return value;
        }

        /// <summary>
        /// Calls Om on any open stream, ignoring exceptions, then clears the binary cache so the
        /// next read starts fresh.
        /// </summary>
        private void ReleaseStream()
        {
            if (this.openStream != null)
            {
                try
                {
                    this.openStream.Om();
                }
                catch (Exception)
                {
                }
                finally
                {
                    this.openStream = null;
                }
            }

            this.cachedRowIndex = -1;
            this.cachedColumnIndex = -1;
            this.cachedValues = null;
        }

        /// <summary>
        /// columnIndex is a position in the row's value list, -1 for a column read through
        /// columnExpression, or -2 for an extra column read from currentRecord.
        /// </summary>
        internal sealed class ColumnBinding
        {
            public int columnIndex;
            public ItemReference columnExpression;
        }

        /// <summary>
        /// Page and bindings held by PageCacheManager. The reported size is rows.K() as stored at
        /// construction, and it stays the same after Release drops the rows.
        /// </summary>
        internal sealed class CachedPage : Licensing.CachedPage
        {
            private int rowCount;
            public ColumnBinding[] columnBindings;
            public ColumnList<IPropertyBag> pageRows;

            public CachedPage(ColumnBinding[] bindings, ColumnList<IPropertyBag> rows)
            {
                this.columnBindings = bindings;
                this.pageRows = rows;
                this.rowCount = rows.K();
            }

            public override void Release()
            {
                this.pageRows = null;
            }

            public override int GetCachedSize()
            {
                int size = this.rowCount;
                return size;
            }
        }
    }
}
