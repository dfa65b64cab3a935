/*
 * Holds several parts of a SQL metadata query layer. Two XML writer subclasses collect text from
 * elements that carry a name attribute. Executors answer queries either from a one-row DUAL table
 * or through metadata data access. A script host runs a parsed query and writes schema rows and
 * data rows into a variable scope. The file also has a LIKE-pattern classifier and a tree of
 * column nodes that ColumnBuilder flattens into ColumnInfo lists named by path.
 * MetadataQueryOperation.Prepare can switch off pooling, so it decides which data access
 * CreateResultSet later uses.
 */
using System;
using EvdeFen.Sql;

namespace Licensing
{
    /// <summary>
    /// Collects name-to-text pairs into an OrderedMap while the base-class skipping flag is set,
    /// for elements whose first attribute passes StringUtil2.e against "name"; the first text seen
    /// for a name is kept.
    /// </summary>
    internal sealed class NameValueCollector : XmlStreamWriter
    {
        public override void BeginElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            // Reset first so an element without a name attribute never inherits the previous
            // element's name, which FinishElement would otherwise store again.
            currentName = null;
            // The base call runs before the attribute check, so command and skipping reflect the
            // base class's handling of this start tag.
            base.BeginElement(namespaceUri, localName, qualifiedName, isEmpty);
            string attrName;
            // The check passes index 0 to command.u and command.rL, and runs only when command.C()
            // is above 0.
            if (skipping && command.C() > 0)
            {
                attrName = command.u(0);
                if (attrName != null && StringUtil2.e(attrName, "name"))
                {
                    currentName = command.rL(0);
                }
            }
        }

        public override void FinishElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            if (skipping && currentName != null)
            {
                // ContainsKey makes the first occurrence win: for two elements both named "id",
                // only the first one's text stays in values.
                if (!ExpressionUtil.qV(currentName) && contentBuffer != null && !values.ContainsKey(currentName))
                {
                    values.q(currentName, contentBuffer.ToString());
                }
            }
            // This block runs before base.FinishElement, so contentBuffer is read before the base
            // class handles the end tag.
            base.FinishElement(namespaceUri, localName, qualifiedName, isEmpty);
        }

        private string currentName = null;
        private OrderedMap values = new OrderedMap();

        /// <summary>
        /// Returns the live map, not a copy, so entries added by later elements also show up in a
        /// result taken earlier.
        /// </summary>
        public OrderedMap GetValues()
        {
            OrderedMap result = values;
            return result;
        }
    }

    /// <summary>
    /// Uses the same selection rules as NameValueCollector, but stores results in a flat list laid
    /// out as name, text, name, text, so index 2k holds a name and 2k+1 holds its text.
    /// </summary>
    internal sealed class NameListCollector : XmlStreamWriter
    {
        public override void BeginElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            currentName = null;
            base.BeginElement(namespaceUri, localName, qualifiedName, isEmpty);
            string attrName;
            if (skipping && command.C() > 0)
            {
                attrName = command.u(0);
                if (attrName != null && StringUtil2.e(attrName, "name"))
                {
                    currentName = command.rL(0);
                }
            }
        }

        public override void FinishElement(string namespaceUri, string localName, string qualifiedName, bool isEmpty)
        {
            if (skipping && currentName != null)
            {
                // IndexOf searches the whole list, text entries included, so an element is skipped
                // when its name equals an earlier name or an earlier stored text; after the pair
                // ("a","b"), a later element named "b" is not added.
                if (!ExpressionUtil.qV(currentName) && contentBuffer != null && names.IndexOf(currentName) < 0)
                {
                    // Both Adds happen together, which keeps names at even positions and texts at
                    // odd ones.
                    names.Add(currentName);
                    names.Add(contentBuffer.ToString());
                }
            }
            base.FinishElement(namespaceUri, localName, qualifiedName, isEmpty);
        }

        private string currentName = null;
        private ColumnList<string> names = new ColumnList<string>();

        public ColumnList<string> GetNames()
        {
            ColumnList<string> result = names;
            return result;
        }
    }

    /// <summary>
    /// Executor whose table map only knows the DUAL table; Prepare builds the map and binds
    /// columns, and CreateResultSet feeds a single row through PagedResultSet.
    /// </summary>
    internal class TableSourceOperation : CommandExecutor
    {
        protected internal SqlTable Table = null;
        private ColumnBinder binder;

        protected internal override void Prepare()
        {
            base.Prepare();
            // Table must be set before BuildTableMap, which receives Table.GetName() with empty
            // catalog and schema.
            Table = e();
            avm = BuildTableMap("", "", Table.GetName(), null);
            binder = new ColumnBinder(E);
            // The binder is given the map just built, so an override of BuildTableMap decides
            // which columns the visitor at the end can resolve.
            binder.Y(Y, avm);
            // Asterisk expansion runs only when ExpressionUtil.qV is false for the table name and
            // a select is present.
            if (!ExpressionUtil.qV(Table.GetName()) && Y.GetSelect() != null)
            {
                q(AsteriskExpander.o(Y, (CommandExecutor) this));
            }
            // The visitor gets the same binder and table map, and it walks the select after any
            // expansion done by q(...) above.
            ColumnMetadataVisitor visitor = new ColumnMetadataVisitor(E, binder, Table.GetCatalog(), Table.GetSchema(), Table.GetName(), avm);
            Y.GetSelect().Accept(visitor);
        }

        protected internal override IResultSet CreateResultSet()
        {
            SqlQueryStatement select = Y.GetSelect();
            E.i();
            // The parameter list holds one bag with DUMMY set to "X", so the result has one row,
            // matching the single DUMMY column from GetDummyColumns.
            ColumnList<IPropertyBag> @params = new ColumnList<IPropertyBag>();
            IPropertyBag param = RowFactory.Y();
            param.Lm("DUMMY", "X");
            @params.Add(param);
            IResultSet rs = new PagedResultSet(@params, (SqlStatement) select, E, (CommandExecutor) this);
            return rs;
        }

        /// <summary>
        /// The base map registers columns only when StringUtil2.e matches the table against "DUAL";
        /// for any other table the map stays empty. The key is lowercased, so "DUAL" is stored as
        /// "dual".
        /// </summary>
        protected internal virtual RenameMap<string, ColumnCollection> BuildTableMap(string @catalog, string schema, string table, ColumnList<SqlJoin> joins)
        {
            RenameMap<string, ColumnCollection> dm = new RenameMap<string, ColumnCollection>();
            if (StringUtil2.e(table, "DUAL"))
            {
                dm.X(table.ToLower(), this.GetDummyColumns(@catalog, schema, table.ToLower()));
            }
            return dm;
        }

        /// <summary>
        /// Builds the shared column list once, under SyncRoot, from the first caller's catalog,
        /// schema and table. Later calls reuse it whatever arguments they pass, and each call gets
        /// its own new ColumnCollection.
        /// </summary>
        private ColumnCollection GetDummyColumns(string @catalog, string schema, string table)
        {
            lock (SyncRoot)
            {
                if (dummyColumns == null)
                {
                    dummyColumns = new ColumnList<ColumnInfo>();
                    int i = 0;
                    // One string column named DUMMY with size text "255", at ordinal 0.
                    dummyColumns.Add(ColumnInfoFactory.G(@catalog, schema, table, "DUMMY", "255", i++, "string", false, true, (string) null, "", 
                        "", "", false, (string) null, false));
                }
            }
            return new ColumnCollection(dummyColumns.d(typeof (ColumnInfo)));
        }

        /// <summary>
        /// Static, so the cached list is shared by every instance and every subclass.
        /// </summary>
        private static ColumnList<ColumnInfo> dummyColumns = null;
        /// <summary>
        /// Protected and static, so subclasses can lock on the same object as GetDummyColumns.
        /// </summary>
        protected internal static object SyncRoot = new object();
    }

    /// <summary>
    /// Executor that reads metadata through IDataAccess; usePooling selects either a wrapped,
    /// connected access or a bare MetadataDataAccess, and Prepare may turn pooling off.
    /// </summary>
    internal sealed class MetadataQueryOperation : TableSourceOperation
    {
        public MetadataQueryOperation(bool use)
        {
            this.usePooling = use;
        }

        /// <summary>
        /// The parameterless constructor takes the pooled path.
        /// </summary>
        public MetadataQueryOperation() : this(true)
        {
        }

        protected internal override void Prepare()
        {
            // Without pooling the full base preparation runs, and its call to the overridden
            // BuildTableMap fetches columns through the direct access.
            if (!this.usePooling)
            {
                base.Prepare();
            }
            else
            {
                // The pooled branch skips base.Prepare, so no table map or binder is built on this
                // path.
                Table = e();
                // A plain "SELECT * FROM t" only gets its star expanded. Setting usePooling to
                // false makes later GetDataAccess calls use the direct access.
                if (IsPlainSelectAll(Y.GetSelect()))
                {
                    q(AsteriskExpander.o(Y, (CommandExecutor) this));
                    usePooling = false;
                }
                else
                {
                    q(AsteriskExpander.o(Y, (CommandExecutor) this));
                    // Any other select also gets the default normalizations, with MetadataProvider
                    // answering metadata lookups.
                    NormalizationOption no = NormalizationOption.BuildNormalizationOption(NormalizationOption.DEFAULT_NORMALIZATIONS);
                    Y.Normalize(no, (IDataMetadata) new MetadataProvider(E));
                }
            }
        }

        /// <summary>
        /// For select statements the kind depends on the table name, matched with
        /// ExpressionUtil.qD. The names sys_sqlinfo or sys_information give 0,
        /// sys_connection_properties or sys_connection_props give 1, and any other table gives 6.
        /// Other statements defer to the base class.
        /// </summary>
        public override int GetSystemKind()
        {
            int result;
            if (Y.GetStatement() is SqlSelectStatement)
            {
                int type = 0;
                if (ExpressionUtil.qD("sys_sqlinfo", Y.GetSelect().GetTableName())
                    || ExpressionUtil.qD("sys_information", Y.GetSelect().GetTableName()))
                {
                }
                else if (ExpressionUtil.qD("sys_connection_properties", Y.GetSelect().GetTableName()) ||
                         ExpressionUtil.qD("sys_connection_props", Y.GetSelect().GetTableName()))
                {
                    type = 1;
                }
                else
                {
                    type = 6;
                }
                result = type;
            }
            else
            {
                result = base.GetSystemKind();
            }
            return result;
        }

        /// <summary>
        /// Columns are fetched before the table name is checked, so the lookup runs even when the
        /// map ends up empty; the joins argument is not read.
        /// </summary>
        protected internal override RenameMap<string, ColumnCollection> BuildTableMap(string @catalog, string schema, string table,
            ColumnList<SqlJoin> joins)
        {
            ColumnInfo[] cols = this.GetDataAccess().GetColumns(@catalog, schema, table);
            RenameMap<string, ColumnCollection> dm = new RenameMap<string, ColumnCollection>();
            if (!ExpressionUtil.qV(table))
            {
                // The key is the lowercased table name, so "Users" becomes "users".
                dm.X(table.ToLower(), new ColumnCollection(cols));
            }
            return dm;
        }

        /// <summary>
        /// Goes through GetDataAccess, so whether Prepare turned usePooling off decides which
        /// access executes the query.
        /// </summary>
        protected internal override IResultSet CreateResultSet()
        {
            SQLQuery query = new SQLQuery(Y, m, null, null);
            IResultSet rs = this.GetDataAccess().ExecuteQuery(query, M, avj);
            return rs;
        }

        /// <summary>
        /// Caches one access per mode in separate fields. When usePooling changes between calls,
        /// the other cached instance is used instead of rebuilding the current one.
        /// </summary>
        private IDataAccess GetDataAccess()
        {
            IDataAccess da;
            if (this.usePooling)
            {
                if (pooledAccess == null)
                {
                    pooledAccess = CreateDataAccess(true);
                }
                da = pooledAccess;
            }
            else
            {
                if (directAccess == null)
                {
                    directAccess = CreateDataAccess(false);
                }
                da = directAccess;
            }
            return da;
        }

        /// <summary>
        /// The pooled path stacks ComputedQuery over ConnectionWrapper over MetadataDataAccess and
        /// calls Connect at once; the direct path returns a bare MetadataDataAccess without calling
        /// Connect.
        /// </summary>
        private IDataAccess CreateDataAccess(bool pooling)
        {
            IDataAccess da;
            if (pooling)
            {
                da = new ConnectionWrapper(E, new MetadataDataAccess(E));
                da = new ComputedQuery(E, da);
                // Any exception from Connect is swallowed, so the wrapped access is returned even
                // when the connection attempt fails.
                try
                {
                    da.Connect();
                }
                catch (Exception)
                {
                }
            }
            else
            {
                da = new MetadataDataAccess(E);
            }
            return da;
        }

        private IDataAccess directAccess = null;
        private IDataAccess pooledAccess = null;
        private bool usePooling;

        /// <summary>
        /// True only when a single wildcard column reads one table that resolves to itself, with no
        /// criteria, no join, no limit, and no non-empty ORDER BY or GROUP BY. "SELECT * FROM t"
        /// gives true; adding "WHERE x = 1" or selecting "a, b" gives false.
        /// </summary>
        private static bool IsPlainSelectAll(SqlQueryStatement select)
        {
            bool complex =
                !(select.GetCriteria() == null && !select.IsJoinQuery() &&
                  (select.GetOrderBy() == null || select.GetOrderBy().Size() == 0) &&
                  (select.GetGroupBy() == null || select.GetGroupBy().Size() == 0) &&
                  select.GetTable() != null && select.GetTable().Resolve() == select.GetTable() &&
                  select.GetLimitExpr() == null && (select.GetColumns().Size() == 1 &&
                                                    select.GetColumns().Get(0) is SqlWildcardColumn));
            return !complex;
        }
    }

    /// <summary>
    /// Result set with no rows: every cursor move returns false and the row count is 0.
    /// </summary>
    internal class EmptyResultSet : ResultSetBase
    {
        public override bool Next()
        {
            bool rv = false;
            return rv;
        }

        public override bool Previous()
        {
            bool rv = false;
            return rv;
        }

        public override bool Absolute(int pos)
        {
            bool rv = false;
            return rv;
        }

        public override int GetRowCount()
        {
            int rv = 0;
            return rv;
        }

        /// <summary>
        /// Copies base state onto a new empty instance, so the duplicate still has no rows.
        /// </summary>
        public override ResultSetBase Duplicate()
        {
            EmptyResultSet rs = new EmptyResultSet();
            this.CopyStateTo(rs);
            ResultSetBase rv = rs;
            return rv;
        }

        /// <summary>
        /// Registration is ignored, so a watcher added here never receives a page event.
        /// </summary>
        public override void AddNextPageWatcher(INextPageWatcher npw)
        {
        }
    }

    /// <summary>
    /// Script operation that runs a query through the scope's IDataAccess and writes schema rows
    /// and data rows back into the scope. It also watches the result set for the next-page token.
    /// </summary>
    internal sealed class ExecOperation : IScriptHost, INextPageWatcher
    {
        /// <summary>
        /// Set once Execute sees a non-empty rows@next value; WriteResult then skips the schema
        /// rows.
        /// </summary>
        private bool hasPageRequest = false;

        /// <summary>
        /// Returns a fixed descriptor string naming the query and param# inputs and a wildcard
        /// output.
        /// </summary>
        public string GetName()
        {
            string result =
                "<rsb:info title=\"ExecOperation\" desc=\"Execute a query by IDataAccess mode.\">\r\n  <input name=\"query\"       desc=\"The query content.\" />\r\n  <input name=\"param#\"      desc=\"The parameter.\"/>\r\n  <output name=\"*\"      \r\n</rsb:info>";
            return result;
        }

        public void Execute(IVariableScope scope)
        {
            IPropertyBag @out = scope.OA();
            QueryParameterCollection list = new QueryParameterCollection();
            // A non-null parser means the bag carried its own query text, and list was filled from
            // the same bag.
            SqlParser sqlParser = ParseQuery(@out, list);
            SQLQuery query;
            string maxrows = scope.OI("rows@next");
            // Fallback path: the parser, parameters and queryid come ready-built from the scope,
            // and every key in the bag is copied into the query settings.
            if (sqlParser == null)
            {
                sqlParser = (SqlParser) scope.Of("query");
                list = (QueryParameterCollection) scope.Of("parameters");
                string queryId = (string) scope.Of("queryid");
                // The second SQLQuery argument is 4 when the parser holds no statement and 1
                // otherwise.
                query = new SQLQuery(sqlParser, sqlParser.GetStatement() == null ? 4 : 1, queryId);
                RenameMap<string, object> settings = new RenameMap<string, object>();
                query.SetSettings(settings);
                string[] ns = @out.GetKeys();
                int i = 0;
                for (; i < ns.Length; i++)
                {
                    string n = ns[i];
                    object v;
                    // A key with more than one value is stored as a string array of all its
                    // values; otherwise the value comes from @out.OH(n).
                    int s = @out.OG(n);
                    if (s > 1)
                    {
                        string[] value = new string[s];
                        int j = 0;
                        for (; j < s; j++)
                        {
                            value[j] = @out.yZ(n, j);
                        }
                        v = value;
                    }
                    else
                    {
                        v = @out.OH(n);
                    }
                    settings.X(n, v);
                }
                // Replaces any rows@next entry the loop copied with a PageInfo built from the
                // scope's text.
                if (maxrows != null && maxrows.Length > 0)
                {
                    settings.X("rows@next", new PageInfo(maxrows));
                    hasPageRequest = true;
                }
            }
            else
            {
                query = new SQLQuery(sqlParser, sqlParser.GetStatement() == null ? 4 : 1);
            }
            // Stops when neither the bag nor the scope supplied a parser.
            if (sqlParser == null)
            {
                return;
            }
            IDataAccess dm = (IDataAccess) scope.Of("dataaccess");
            IResultSet rs = null;
            try
            {
                // When the access has a chained next access, the query runs on that one instead.
                IDataAccess next = dm.GetNext();
                if (next != null)
                {
                    rs = next.ExecuteQuery(query, list, 0);
                }
                else
                {
                    rs = dm.ExecuteQuery(query, list, 0);
                }
                // Registers this object so that the result set can report the page token through
                // OnPageEnd, and WriteResult then copies that token into a row.
                rs.AddNextPageWatcher(this);
                WriteResult(scope, rs);
            }
            catch (Exception ex)
            {
                // The result set is closed before rethrowing, and any error from Close is dropped
                // so that the original exception is the one wrapped in LogException.
                if (rs != null)
                {
                    try
                    {
                        rs.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
                throw new LogException("ExecOperation", ExpressionUtil.ln(ex), ex);
            }
        }

        /// <summary>
        /// Maps each lowercased column alias to its ordinal and adds rows@next one past the last
        /// column, which gives every output row one extra slot for the page token. With columns a,
        /// b, c the map is a→0, b→1, c→2 and rows@next→3.
        /// </summary>
        public void WriteResult(IVariableScope scope, IResultSet rs)
        {
            OrderedMap columnIndex = new OrderedMap();
            ColumnInfo[] cols = rs.GetMetadata();
            // A result set without metadata writes nothing at all.
            if (cols == null)
            {
                return;
            }
            for (int i = 0; i < cols.Length; i++)
            {
                ColumnInfo ci = cols[i];
                string cn = ci.GetColumnAlias();
                columnIndex.q((object) cn.ToLower(), (object) i);
            }
            columnIndex.q((object) "rows@next", (object) cols.Length);
            // Schema rows, one per column with @isschema set to "true", are written only when no
            // page was requested, so a paged call writes data rows only.
            if (!hasPageRequest)
            {
                for (int i = 0; i < cols.Length; i++)
                {
                    ColumnInfo ci = cols[i];
                    scope.yP("Ordinal", "" + i);
                    scope.yP("@isschema", "true");
                    scope.yP("IsKey", ci.GetIsKey() ? "true" : "false");
                    scope.yP("NumericScale", "" + ci.GetScale());
                    scope.yP("NumericPrecision", "" + ci.GetPrecision());
                    scope.yP("ColumnSize", "" + ci.GetColumnSize());
                    scope.yP("DataTypeName", ColumnInfoFactory.X(ci.GetDataType()));
                    scope.yP("Description", ci.GetDescription());
                    scope.yP("IsAutoIncrement", ci.GetIsAutoIncrement() ? "true" : "false");
                    scope.yP("BaseCatalogName", ci.GetCatalogName());
                    scope.yP("BaseSchemaName", ci.GetSchemaName());
                    scope.yP("BaseTableName", ci.GetTableName());
                    scope.yP("TableName", ci.GetTableAlias());
                    scope.yP("BaseColumnName", ci.GetColumnName());
                    scope.yP("ColumnName", ci.GetColumnAlias());
                    // Each batch of yP calls is followed by one scope.OL() call, one per schema
                    // row.
                    scope.OL();
                }
            }
            IPropertyBag output = scope.OP();
            output.cm(true);
            NodeList row = null;
            bool wroteNextPage = false;
            while (rs.Next())
            {
                row = new NodeList(columnIndex.M());
                row.K(columnIndex.M());
                output.SetTable(columnIndex);
                for (int i = 0; i < cols.Length; i++)
                {
                    // Each value is requested with argument 16 and cast to string.
                    string value = (string) rs.GetValue(i, 16);
                    row.h(i, value);
                }
                // The token goes into the first data row read after OnPageEnd has set it, and only
                // once.
                if (!wroteNextPage && nextPageToken != null)
                {
                    row.h((int) columnIndex.q((object) "rows@next"), nextPageToken);
                    wroteNextPage = true;
                }
                output.SetList(row);
                scope.OL();
            }
            // Closed after the last row has been read.
            rs.Close();
            // If no row received the token during the loop, it is set on the last row object after
            // that row was passed to SetList. With zero rows, row stays null and the token is not
            // written.
            if (!wroteNextPage && nextPageToken != null && row != null)
            {
                row.h((int) columnIndex.q((object) "rows@next"), nextPageToken);
            }
        }

        /// <summary>
        /// Parses the bag's query text and builds the parameter list. It returns null when
        /// ExpressionUtil.qV is true for the text, and it returns the parser with no parameters
        /// when parsing produced neither a statement nor a failure.
        /// </summary>
        private static SqlParser ParseQuery(IPropertyBag input, QueryParameterCollection list)
        {
            string query = input.OH("query");
            if (ExpressionUtil.qV(query))
            {
                return null;
            }
            SqlParser cp = SqlParser.Parse(query);
            // A failed parse is thrown as a LogException built from the parse error.
            if (cp.GetStatement() == null && cp.GetFailedParseException() != null)
            {
                throw new LogException("", ExpressionUtil.ln(cp.GetFailedParseException()));
            }
            if (cp.GetStatement() == null)
            {
                return cp;
            }
            SqlCollection<SqlValueExpression> pars = cp.GetStatement().GetParameterList();
            for (int i = 0; i < pars.Size(); i++)
            {
                SqlValueExpression sve = pars.Get(i);
                string pname = sve.GetParameterName();
                string cname = pname;
                // A named parameter is looked up without its leading "@": "@id" reads key "id",
                // while the QueryParameter keeps the name "@id".
                if (pname.StartsWith("@"))
                {
                    cname = StringUtil2.b(pname, 1);
                }
                string pval = input.OH(cname);
                // When ExpressionUtil.qV is true for the named value, the positional "param" value
                // at index i is used instead, so the third parameter falls back to param index 2.
                if (ExpressionUtil.qV(pval))
                {
                    pval = input.yZ("param", i);
                }
                QueryParameter qp = new QueryParameter(pname, pval);
                list.Add(qp);
            }
            try
            {
                // Runs after every parameter has been added, using SqlValue.DEFAULTDATETIMEFORMAT;
                // any failure is rethrown as an ExecOperation LogException.
                MetadataReader.F(cp, list, SqlValue.DEFAULTDATETIMEFORMAT);
            }
            catch (Exception ex)
            {
                throw new LogException("ExecOperation", ExpressionUtil.ln(ex), ex);
            }
            return cp;
        }

        /// <summary>
        /// Null until OnPageEnd runs; WriteResult writes it into a row only when it is non-null.
        /// </summary>
        private string nextPageToken;

        /// <summary>
        /// Does nothing; only the page-end event is handled.
        /// </summary>
        public void OnNextPage(object state)
        {
        }

        public void OnPageEnd(PageInfo pi)
        {
            nextPageToken = pi.GetPageToken();
        }
    }

    /// <summary>
    /// Classifies a LIKE pattern by where '%' appears: kind 0 for null or a lone "%", 1 for equals,
    /// 2 for starts with, 3 for ends with and 4 for contains.
    /// </summary>
    internal class LikePattern
    {
        public readonly int MatchKind;
        public readonly string Text;
        public readonly string Column;

        public LikePattern(int type, string q, string column)
        {
            MatchKind = type;
            this.Text = q;
            Column = column;
        }

        /// <summary>
        /// The checks run in order, so a pattern with '%' at both ends becomes kind 4 before the
        /// single-end checks are reached: "%ab%" is 4, "ab%" is 2, "%ab" is 3 and "ab" is 1. Only a
        /// leading or trailing '%' counts, so "a%b" is kind 1, and escapeString plays no part in
        /// the classification. The second argument is stored as Column.
        /// </summary>
        public static LikePattern Parse(string input, string escapeString)
        {
            int type;
            string q;
            if (input == null)
            {
                type = 0;
                q = null;
            }
            else if (input.Equals("%"))
            {
                type = 0;
                q = null;
            }
            else if (input.StartsWith("%") && input.EndsWith("%"))
            {
                type = 4; /* CONTAINS */
                q = StringUtil2.i(input, 1, input.Length - 1);
            }
            else if (input.EndsWith("%"))
            {
                type = 2; /* STARTS WITH */
                q = StringUtil2.i(input, 0, input.Length - 1);
            }
            else if (input.StartsWith("%"))
            {
                type = 3; /* ENDS WITH */
                q = StringUtil2.b(input, 1);
            }
            else
            {
                type = 1; /* EQUALS_TO */
                q = input;
            }
            return new LikePattern(type, q, escapeString);
        }
    }

    internal partial class ColumnNode
    {
        /// <summary>
        /// The path element for this node, either a name or an int index set by
        /// IndexedNode.GetChild; ColumnBuilder appends it to the column path.
        /// </summary>
        protected internal object Value;
        private ColumnInfo columnInfo;
        private NodeKind kind;
        private ColumnList<ColumnNode> children;

        protected internal ColumnNode(object @string, ColumnInfo ci)
        {
            Value = @string;
            columnInfo = ci;
            kind = NodeKind.Column;
            children = new ColumnList<ColumnNode>();
        }

        /// <summary>
        /// Builds a ColumnInfo from the value's string form, passed as both arguments, so name,
        /// indexed and wrapped nodes carry column info without a caller supplying one.
        /// </summary>
        internal ColumnNode(object @string, NodeKind type)
        {
            Value = @string;
            kind = type;
            columnInfo = new ColumnInfo(@string + "", @string + "");
            children = new ColumnList<ColumnNode>();
        }

        /// <summary>
        /// Leaves every field unset; the Clone overrides use it and then fill the fields through
        /// CopyFrom.
        /// </summary>
        internal ColumnNode()
        {
        }

        public static ColumnNode ForColumn(object value, ColumnInfo ci)
        {
            ColumnNode list = new ColumnNode(value, ci);
            return list;
        }

        public static ColumnNode FromName(string value)
        {
            ColumnNode list = new NameNode(value);
            return list;
        }

        public static ColumnNode FromIndexed(string value, ColumnNode template, int index)
        {
            ColumnNode list = new IndexedNode(value, template, index);
            return list;
        }

        public static ColumnNode FromWrapped(object value, ColumnNode template)
        {
            ColumnNode list = new WrappedNode(value, template);
            return list;
        }

        /// <summary>
        /// Counts the real children list; IndexedNode overrides this when it has a fixed count.
        /// </summary>
        public virtual int GetChildCount()
        {
            int dm = children.K();
            return dm;
        }

        public virtual ColumnNode GetChild(int i)
        {
            ColumnNode dm = children.LN(i);
            return dm;
        }

        public virtual void AddChild(ColumnNode sub)
        {
            children.Add(sub);
        }

        public object GetValue()
        {
            object result = Value;
            return result;
        }

        public bool IsPlain()
        {
            bool result = kind == NodeKind.Column;
            return result;
        }

        public bool IsName()
        {
            bool result = kind == NodeKind.Name;
            return result;
        }

        public bool IsIndexed()
        {
            bool result = kind == NodeKind.Indexed;
            return result;
        }

        public ColumnInfo GetColumnInfo()
        {
            ColumnInfo result = columnInfo;
            return result;
        }

        /// <summary>
        /// Shallow copy: the clone shares the children list and the ColumnInfo with the original,
        /// so AddChild on either one changes both. Subclasses override it so the clone keeps its
        /// runtime type.
        /// </summary>
        public virtual ColumnNode Clone()
        {
            ColumnNode dm = new ColumnNode();
            dm.CopyFrom(this);
            ColumnNode result = dm;
            return result;
        }

        /// <summary>
        /// Copies references, not contents.
        /// </summary>
        protected internal void CopyFrom(ColumnNode o)
        {
            Value = o.Value;
            columnInfo = o.columnInfo;
            kind = o.kind;
            Value = o.Value;
            children = o.children;
        }
    }

    /// <summary>
    /// Node of kind Name; ColumnBuilder descends into its children only when expandNested is set.
    /// </summary>
    internal sealed class NameNode : ColumnNode
    {
        protected internal NameNode(object @string) : base(@string, NodeKind.Name)
        {
        }

        private NameNode()
        {
        }

        public override ColumnNode Clone()
        {
            NameNode dm = new NameNode();
            dm.CopyFrom(this);
            ColumnNode result = dm;
            return result;
        }
    }

    /// <summary>
    /// Node of kind Indexed. With count -1 its children are the ones added to it; with count 0 or
    /// more they are generated on demand from the template.
    /// </summary>
    internal sealed class IndexedNode : ColumnNode
    {
        private ColumnNode template;
        private int count;

        protected internal IndexedNode(object @string, ColumnNode template, int i) : base(@string, NodeKind.Indexed)
        {
            this.template = template;
            count = i;
        }

        private IndexedNode()
        {
        }

        /// <summary>
        /// With count 3 it reports 3 children no matter how many were added; with count -1 it
        /// reports the added ones.
        /// </summary>
        public override int GetChildCount()
        {
            int rv;
            if (count > -1)
            {
                rv = count;
            }
            else
            {
                rv = base.GetChildCount();
            }
            return rv;
        }

        /// <summary>
        /// Each generated child is a new clone of the template with Value set to the int i, so
        /// child 2 adds 2 to the path. The index i is not checked against count.
        /// </summary>
        public override ColumnNode GetChild(int i)
        {
            ColumnNode rv;
            if (count > -1)
            {
                ColumnNode child = template.Clone();
                child.Value = i;
                rv = child;
            }
            else
            {
                rv = base.GetChild(i);
            }
            return rv;
        }

        /// <summary>
        /// Copies count and template too, which CopyFrom does not handle.
        /// </summary>
        public override ColumnNode Clone()
        {
            IndexedNode dm = new IndexedNode();
            dm.CopyFrom(this);
            dm.count = count;
            dm.template = template;
            ColumnNode result = dm;
            return result;
        }
    }

    /// <summary>
    /// Node of kind Wrapped with the template as its first child. ColumnBuilder treats this kind as
    /// a leaf, so it yields one column from its own ColumnInfo and does not expand the template.
    /// </summary>
    internal sealed class WrappedNode : ColumnNode
    {
        protected internal WrappedNode(object @string, ColumnNode template) : base(@string, NodeKind.Wrapped)
        {
            AddChild(template);
        }

        private WrappedNode()
        {
        }

        public override ColumnNode Clone()
        {
            WrappedNode dm = new WrappedNode();
            dm.CopyFrom(this);
            ColumnNode result = dm;
            return result;
        }
    }

    /// <summary>
    /// Flattens the node trees from BuildNode into ColumnInfo lists named by their paths;
    /// subclasses supply the number of top-level columns for a table and the node for each.
    /// </summary>
    internal abstract class ColumnBuilder
    {
        private PathSettings settings;

        protected internal abstract int CountColumns(SqlTable p0);

        protected internal abstract ColumnNode BuildNode(SqlTable p0, int p1);

        public ColumnBuilder()
        {
            settings = new PathSettings();
        }

        /// <summary>
        /// Expands the CountColumns top-level nodes in order and joins their leaves. A second pass
        /// rebuilds each entry with its position i, because ExpandNode gives every leaf ordinal -1.
        /// A node that expands to two leaves followed by a plain node gives ordinals 0, 1 and 2.
        /// </summary>
        public ColumnInfo[] GetColumns2(SqlTable st)
        {
            int ctCols = this.CountColumns(st);
            ColumnList<ColumnInfo> dj = new ColumnList<ColumnInfo>();
            int i = 0;
            for (; i < ctCols; i++)
            {
                AddAll(dj, BuildColumnsAt(st, i));
            }
            i = 0;
            for (; i < dj.K(); i++)
            {
                dj.l(i, new ColumnInfo(i, dj.LN(i)));
            }
            ColumnInfo[] result = dj.s();
            return result;
        }

        private ColumnInfo[] BuildColumnsAt(SqlTable st, int at)
        {
            ColumnNode sl = BuildNode(st, at);
            // Expansion starts from an empty path, so a top-level leaf is named by its own value.
            ColumnInfo[] result = ExpandNode(new object[0], sl);
            return result;
        }

        private ColumnInfo[] ExpandNode(object[] p, ColumnNode sl)
        {
            ColumnList<ColumnInfo> cols = new ColumnList<ColumnInfo>();
            // The node's value is appended before its kind is checked, so leaves and branches
            // alike include it in the path.
            object[] path = Append(p, sl.GetValue());
            // Name nodes are descended only when expandNested is set; PathSettings leaves it
            // false, so by default they fall through to the leaf branch.
            if (settings.expandNested && sl.IsName())
            {
                int ct = sl.GetChildCount();
                int i = 0;
                for (; i < ct; i++)
                {
                    ColumnNode child = sl.GetChild(i);
                    AddAll(cols, ExpandNode(path, child));
                }
            }
            else if (settings.indexMap != null && sl.IsIndexed())
            {
                // Indexed nodes are descended only when indexMap is non-null, and PathSettings
                // leaves it null by default.
                int pchild = GetIndexedChildCount(path, sl);
                int i = 0;
                for (; i < pchild; i++)
                {
                    ColumnNode child = sl.GetChild(i);
                    AddAll(cols, ExpandNode(path, child));
                }
            }
            else
            {
                // Leaf case: every attribute of the node's ColumnInfo is carried over except two.
                // The ordinal becomes -1 and the column name becomes the joined path.
                ColumnInfo cur = sl.GetColumnInfo();
                ColumnInfo ci = new ColumnInfo(-1,
                    cur.GetCatalogName(), cur.GetSchemaName(), cur.GetTableName(),
                    BuildPath(path), cur.GetDataType(), cur.GetBinaryDataType(),
                    cur.GetColumnSize(), cur.GetPrecision(), cur.GetScale(),
                    cur.GetIsDbGenerated(), cur.GetIsOwnedByDB(), cur.GetIsHidden(),
                    cur.GetIsNullable(), cur.GetIsReadonly(), cur.GetIsKey(), cur.GetIsAutoIncrement(),
                    cur.GetDescription(), cur.GetReference(), InfoUtilities.CloneExtraInfo(cur)
                    );
                cols.Add(ci);
            }
            ColumnInfo[] rv = cols.s();
            return rv;
        }

        /// <summary>
        /// Looks up the lowercased joined path in indexMap. A missing key or a stored -1 falls back
        /// to the node's own child count, and a negative result is raised to 0. With "tags"→3 in
        /// the map, the path "Tags" expands three children.
        /// </summary>
        private int GetIndexedChildCount(object[] path, ColumnNode sl)
        {
            string pname = BuildPath(path).ToLower();
            int pchild = -1;
            if (settings.indexMap != null)
            {
                if (settings.indexMap.ContainsKey(pname))
                {
                    pchild = settings.indexMap.h(pname);
                }
            }
            if (pchild == -1)
            {
                pchild = sl.GetChildCount();
            }
            if (pchild < 0)
            {
                pchild = 0;
            }
            return pchild;
        }

        /// <summary>
        /// When StringUtil2.e matches Mode against "JSONPATH" the path is joined with JoinJsonPath;
        /// PERIOD or any other mode uses JoinPath. Both use the same separator.
        /// </summary>
        private string BuildPath(object[] p)
        {
            string type = settings.Mode;
            string rv;
            if (type != null && StringUtil2.e(type, "JSONPATH"))
            {
                rv = JoinJsonPath(p, settings.separator);
            }
            else
            {
                rv = JoinPath(p, settings.separator);
            }
            return rv;
        }

        /// <summary>
        /// Works like JoinPath, except that int elements, which generated indexed children carry,
        /// are passed to cw between "[" and "]". The separator is still added before them.
        /// </summary>
        private static string JoinJsonPath(object[] p, string sep)
        {
            CharBuffer p1 = new CharBuffer();
            object o;
            for (int i = 0; i < p.Length; i++)
            {
                o = p[i];
                if (p1.b() > 0)
                {
                    p1.cw(sep);
                }
                if (o is int)
                {
                    p1.cw("[").cw(o).cw("]");
                }
                else
                {
                    p1.cw(o);
                }
            }
            string rv = p1.ToString();
            return rv;
        }

        private static string JoinPath(object[] p, string sep)
        {
            CharBuffer p1 = new CharBuffer();
            object o;
            for (int i = 0; i < p.Length; i++)
            {
                o = p[i];
                if (p1.b() > 0)
                {
                    p1.cw(sep);
                }
                p1.cw(o);
            }
            string rv = p1.ToString();
            return rv;
        }

        /// <summary>
        /// A new array is made on each call, so sibling branches each get their own path array
        /// built from the same parent path.
        /// </summary>
        private static object[] Append(object[] p, object o)
        {
            object[] rv = new object[p.Length + 1];
            ArrayCopier.Q(p, 0, rv, 0, p.Length);
            rv[rv.Length - 1] = o;
            return rv;
        }

        private static void AddAll(ColumnList<ColumnInfo> dj, ColumnInfo[] cs)
        {
            foreach (ColumnInfo ci in cs)
            {
                dj.Add(ci);
            }
        }

        /// <summary>
        /// Defaults are PERIOD mode, a "." separator, no name expansion and no index map, so
        /// unchanged settings turn every top-level node into exactly one column.
        /// </summary>
        private sealed class PathSettings
        {
            public string Mode;
            public string separator;
            public bool expandNested;
            public RenameMap<string, int> indexMap;

            public PathSettings()
            {
                Mode = "PERIOD";
                separator = ".";
                expandNested = false;
                this.indexMap = null;
            }
        }
    }
}
