/*
 * Runs queries for a Hive-backed data access chain and turns what comes back into result sets.
 * ExecuteQueryCore maps the parsed statement to an operation code and opens a cursor, either one
 * pager or a QueryChain over splitter slices. It then builds the result set through either
 * BuildQueryResult or CreateResultSet, chosen by the UseNewResultSetPolicy setting. Both builders
 * read rows from the cursor and pick column metadata from schema rows, the parsed select, a
 * DELETEBY key list or cursor info. The lazily created QueryPipeline, schema resolver and
 * ignored-type list are shared per instance. PageCacheManager keeps CachedPage objects and
 * releases the oldest ones beyond a configured count.
 */
using System;

namespace Licensing {
    /// <summary>
    /// Abstract base for a data access link. Subclasses supply the connection, transaction and
    /// catalog members, and this class supplies the query, paging and path helpers they share. It
    /// also registers itself as the next-page watcher of the result sets it builds.
    /// </summary>
    internal abstract class QueryDataAccessBase : EvdeFen.Sql.IDataAccess, EvdeFen.Sql.IQueryEvaluation, EvdeFen.Sql.INextPageWatcher {
        /// <summary>
        /// Built on the first GetSchemaResolver call and reused after that.
        /// </summary>
        private SchemaResolver schemaResolver;
        /// <summary>
        /// Next link in the access chain. PrepareQuery forwards to it, and it may be null.
        /// </summary>
        protected internal EvdeFen.Sql.IDataAccess nextAccess;
        /// <summary>
        /// Set by casting the IDataConnection in the constructor and in SetConnection. A non-null
        /// connection of any other type makes that cast throw InvalidCastException.
        /// </summary>
        protected internal HiveConnection connection;

        /// <summary>
        /// Stays null until the first FilterIgnoredTypes call. It is then filled once from the
        /// "ignoretypes" connection property, lowercased, and not read again.
        /// </summary>
        private ColumnList<string> ignoredTypes = null;
        /// <summary>
        /// Created on first use by GetQueryPipeline and shared by every pipeline-based method here.
        /// </summary>
        private QueryPipeline queryPipeline = null;

        protected internal QueryDataAccessBase(EvdeFen.Sql.IDataConnection dataConnection, EvdeFen.Sql.IDataAccess next) {
            connection = (HiveConnection)dataConnection;
            nextAccess = next;
        }

        /// <summary>
        /// Replaces only the connection. The resolver, ignored-type list and pipeline, if already
        /// built, stay as they were created.
        /// </summary>
        public virtual void SetConnection(EvdeFen.Sql.IDataConnection dataConnection) {
            connection = (HiveConnection)dataConnection;
        }

        public EvdeFen.Sql.DbOption GetDbOption() {
            return connection.GetDbOptions();
        }

        public EvdeFen.Sql.IDataAccess GetNext() {
            return nextAccess;
        }

        /// <summary>
        /// With no next link this returns null and does no preparation of its own.
        /// </summary>
        public virtual EvdeFen.Sql.IResultSet PrepareQuery(EvdeFen.Sql.SQLQuery query) {
            if (nextAccess == null) {
                return null;
            }
            return nextAccess.PrepareQuery(query);
        }

        /// <summary>
        /// Refreshes the NextPageToken record when the page is a PagedResultSet. Any other page
        /// object is ignored.
        /// </summary>
        public void OnNextPage(object page) {
            if (page is PagedResultSet) {
                ApplyNextPageToken((PagedResultSet)page);
            }
        }

        /// <summary>
        /// Nothing is done when a page ends.
        /// </summary>
        public void OnPageEnd(EvdeFen.Sql.PageInfo pageInfo) {
        }

        /// <summary>
        /// Resolves name to a schema file path and runs the procedure that the pipeline finds for
        /// the request's path. The items collected in a fresh ChangeTracker are returned. When no
        /// procedure is found, the tracker is drained without ever being handed to the pipeline.
        /// </summary>
        public ColumnList<IPropertyBag> ExecuteMetadataQuery(string name, bool isScript) {
            OrderedMap parameters = new OrderedMap();
            // Sets the "@info" parameter to "1" for this request.
            parameters.q((object)"@info", (object)"1");
            string path = BuildFilePath(name, isScript);
            QueryRequest request = QueryRequest.b(path, parameters);
            QueryPipeline pipeline = GetQueryPipeline();
            ChangeTracker tracker = new ChangeTracker();
            RemoteProcedure procedure = pipeline.b((string)request.n());
            if (procedure != null) {
                // The scope is created with the tracker, so rows the procedure produces are
                // collected there for DrainItems.
                IVariableScope scope = pipeline.i(request, tracker);
                pipeline.C(scope, procedure);
            }
            return tracker.DrainItems();
        }

        /// <summary>
        /// Builds a new evaluation object from the connection on every call and delegates to it.
        /// </summary>
        public virtual EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query) {
            EvdeFen.Sql.IQueryEvaluation evaluation = connection.CreateQueryEvaluation();
            return evaluation.CanExecute(query);
        }

        public EvdeFen.Sql.IDataConnection GetConnection() {
            return connection;
        }

        public abstract bool GetAutoCommit();

        public abstract void SetAutoCommit(bool autoCommit);

        public abstract void BeginTransaction();

        public abstract void CommitTransaction();

        public abstract void RollbackTransaction();

        public abstract int GetIsolationLevel();

        public abstract void SetIsolationLevel(int level);

        public abstract void Reset();

        public abstract string[] GetCatalogs();

        public abstract EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog);

        public abstract EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table);

        public abstract EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string view);

        public abstract EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table);

        public abstract EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string table);

        public abstract EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure);

        public abstract EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);

        public abstract EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int commandFlags);

        public abstract void TestConnection();

        public abstract void Connect();

        public abstract void Disconnect();

        /// <summary>
        /// A name with no '.' gets ".rsd" when isScript is true and ".rsb" otherwise, before it is
        /// joined to the schema location. For example, "orders" becomes location + "/orders.rsd"
        /// for a script. A name that already contains a dot is joined unchanged. A null name throws
        /// NullReferenceException at IndexOf.
        /// </summary>
        protected internal string BuildFilePath(string name, bool isScript) {
            if (name.IndexOf('.') < 0) {
                return CombinePath(connection.GetSchemaLocation(), name) + (isScript ? ".rsd" : ".rsb");
            }
            return CombinePath(connection.GetSchemaLocation(), name);
        }

        /// <summary>
        /// For command type 4 the name is taken, in order, from the callable's SP name, then the
        /// exec table name, then the third token SqlTokenHelper.d yields from the original text.
        /// Fewer than three tokens gives "". Other command types use the statement's table name, or
        /// "" when there is no statement.
        /// </summary>
        protected internal static string GetTargetTableName(EvdeFen.Sql.SqlParser parser, int commandType) {
            if (commandType == 4) {
                if (parser.GetCallable() != null) {
                    return parser.GetCallable().GetSPName();
                }
                if (parser.GetExec() != null) {
                    return parser.GetExec().GetTableName();
                }
                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());
                string[] tokens = SqlTokenHelper.d(tokenizer);
                if (tokens.Length >= 3) {
                    return tokens[2];
                }
                return "";
            }
            if (parser.GetStatement() != null) {
                return parser.GetStatement().GetTableName();
            }
            return "";
        }

        /// <summary>
        /// Maps a type name to "string" when it appears in the ignoretypes list, compared
        /// lowercased. For example, with ignoretypes "Date,Time" the input "DATE" becomes "string"
        /// and "int" stays "int". An entry "*" maps every type, and a null typeName always ends as
        /// "string".
        /// </summary>
        protected internal string FilterIgnoredTypes(string typeName) {
            string result = typeName;
            if (this.ignoredTypes == null) {
                this.ignoredTypes = new ColumnList<string>();
                string setting = connection.GetConnectionProperty("ignoretypes");
                // A missing or empty property leaves the list empty but non-null, so the property
                // is not read again on later calls.
                if (setting != null && !setting.Equals("")) {
                    setting = setting.ToLower();
                    try {
                        // If splitting the value throws, the original exception is replaced by a
                        // localized InvalidConnectionProperty error that quotes the lowercased
                        // value.
                        string[] types = ExpressionUtil.qp(setting, ',');
                        for (int i = 0; i < types.Length; i++) {
                            this.ignoredTypes.Add(types[i]);
                        }
                    } catch (System.Exception) {
                        string code = "InvalidConnectionProperty";
                        string message = "Incorrect value for the connection property Ignore Types. It must be a comma-separated string of types. The following value was provided: [{0}].";
                        object[] args = new object[1];
                        args[0] = setting;
                        throw Localizer.a(code, message, args);
                    }
                }
            }
            if (this.ignoredTypes.K() > 0) {
                if (this.ignoredTypes.Contains("*") || (typeName != null && this.ignoredTypes.Contains(typeName.ToLower()))) {
                    result = "string";
                }
            }
            // Reached with null only when typeName was null and no ignore rule replaced it.
            if (result == null) {
                result = "string";
            }
            return result;
        }

        /// <summary>
        /// When the SupportsMultipleSchemas option is set, "ApacheHive" is always used. Otherwise
        /// the connection's schema name is used, falling back to "ApacheHive" when
        /// ExpressionUtil.qV reports true for it. The resolver is built once, so later schema name
        /// changes are not picked up.
        /// </summary>
        protected internal SchemaResolver GetSchemaResolver() {
            if (schemaResolver == null) {
                string schemaName;
                if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas)) {
                    schemaName = "ApacheHive";
                } else {
                    schemaName = connection.GetSchemaName();
                    if (ExpressionUtil.qV(schemaName)) {
                        schemaName = "ApacheHive";
                    }
                }
                schemaResolver = SchemaResolver.n(schemaName);
            }
            return schemaResolver;
        }

        /// <summary>
        /// Operation codes are 2 for UPDATE/MERGE, 1 for INSERT/UPSERT, 3 for DELETE and 4 for
        /// GETDELETED. They apply only to command types other than 4 that are not stored
        /// procedures. Anything else stays 0.
        /// </summary>
        protected virtual EvdeFen.Sql.IResultSet ExecuteQueryCore(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int commandFlags, string requestTag, OrderedMap options) {
            int operation = 0;
            int commandType = query.GetCommandType();
            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            if (commandType != 4 && !parser.IsStoredProcedure()) {
                if (parser.GetStatementType() == EvdeFen.Sql.StatementType.UPDATE || parser.GetStatementType() == EvdeFen.Sql.StatementType.MERGE) {
                    operation = 2;
                } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.INSERT || parser.GetStatementType() == EvdeFen.Sql.StatementType.UPSERT) {
                    operation = 1;
                } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.DELETE) {
                    operation = 3;
                } else if (parser.GetStatementType() == EvdeFen.Sql.StatementType.GETDELETED) {
                    operation = 4;
                }
            }
            // Declared outside the try so the catch can shut down a cursor that was already
            // opened.
            IQueryCursor cursor = null;
            EvdeFen.Sql.IResultSet result;
            try {
                // Without a configured splitter the query runs as one sliced result. With one, a
                // non-empty slice array is run as a QueryChain, and a null or empty array falls
                // back to the single result.
                IQuerySplitter splitter = (IQuerySplitter)SqlDialectRegistry.ConfigurationStore.GetConfigAsObject(EvdeFen.Sql.DbOptions.QuerySlicer);
                if (splitter == null) {
                    cursor = CreateSlicedResult(query, parameters, commandFlags, operation, requestTag, options);
                } else {
                    EvdeFen.Sql.SQLQuery[] slices = splitter.h(connection, query);
                    if (slices != null && slices.Length > 0) {
                        cursor = new QueryChain(this, slices, parameters, commandFlags, operation, requestTag, options);
                    } else {
                        cursor = CreateSlicedResult(query, parameters, commandFlags, operation, requestTag, options);
                    }
                }
                if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseNewResultSetPolicy, false)) {
                    result = CreateResultSet(query, commandFlags, cursor);
                } else {
                    result = this.BuildQueryResult(query, commandFlags, cursor);
                }
            } catch (System.Exception ex) {
                // The cursor is still null when the failure happened before it was created. Any
                // open cursor is shut down before the exception is thrown again.
                if (cursor != null) {
                    cursor.Shutdown();
                }
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// Older result builder. It finds the target table, reads all rows through ReadWithFallback
        /// and decides whether the statement returns rows. Row-returning statements get a
        /// PagedResultSet backed by the cursor. Statements that PQ accepts get a count of
        /// successful LastResultInfo rows. Everything else gets a RowCountResult.
        /// </summary>
        protected internal ResultSetBase BuildQueryResult(EvdeFen.Sql.SQLQuery query, int commandFlags, IQueryCursor cursor) {
            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            EvdeFen.Sql.SqlTable table = null;
            // Rows-affected value for statements that return no rows. It drops to 0 when a
            // MissingKeyException is absorbed below.
            int affectedRows = 1;
            if (parser.GetStatement() != null) {
                table = parser.GetStatement().GetTable();
            } else if (query.GetCommandType() == 4) {
                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());
                string[] tokens = SqlTokenHelper.d(tokenizer);
                if (tokens.Length >= 3) {
                    table = new EvdeFen.Sql.SqlTable(tokens[2]);
                }
            }
            if (table == null) {
                // Placeholder table so the later GetName, GetCatalog and GetSchema calls always
                // have an object.
                table = new EvdeFen.Sql.SqlTable("DUMMY");
            }
            string schemaMode = GetDbOption().GetResultsIncludeSchema();
            ColumnList<IPropertyBag> rows;
            try {
                rows = cursor.ReadWithFallback();
            } catch (MissingKeyException ex) {
                // A MissingKeyException is rethrown only when the ThrowsKeyNotFound connection
                // property is true. Otherwise the result becomes empty, schemaMode is set to ""
                // and affectedRows to 0.
                if (connection.GetBooleanProperty("ThrowsKeyNotFound", false)) {
                    throw ex;
                }
                rows = new ColumnList<IPropertyBag>();
                schemaMode = "";
                affectedRows = 0;
            }
            bool isExecute = MetadataReader.C(connection, query);
            bool isMetadata = MetadataReader.F(query, connection);
            // Select, GetDeleted and XML statements return rows, and so do queries that
            // MetadataReader flags as metadata or execute queries.
            bool returnsRows = parser.GetSelect() != null || parser.GetGetDeleted() != null || parser.GetXml() != null || isMetadata || isExecute;
            if (returnsRows) {
                EvdeFen.Sql.ISqlQueryVisitor visitor = null;
                ColumnList<IPropertyBag> schemaRows = cursor.GetRows();
                // When schemaMode is not qV or this is an execute query, schema rows decide the
                // mode. Present schema rows make an execute query "FullSchema", and absent schema
                // rows clear the mode to null.
                if (!ExpressionUtil.qV(schemaMode) || isExecute) {
                    if (schemaRows != null) {
                        if (isExecute) {
                            schemaMode = "FullSchema";
                        }
                    } else {
                        schemaMode = null;
                    }
                }
                EvdeFen.Sql.SqlParser resultParser;
                // A qV mode builds metadata from the parsed query and table map. "FullSchema"
                // builds it from the cursor's schema rows. Any other value throws "Keyword not
                // supported".
                if (ExpressionUtil.qV(schemaMode)) {
                    RenameMap<string, ColumnCollection> tableMap;
                    if (isMetadata) {
                        ColumnCollection info = cursor.GetInfo();
                        // A metadata query whose cursor info has r() equal to 0 returns an empty
                        // RowCountResult straight away.
                        if (info.r() == 0) {
                            return new RowCountResult(0);
                        }
                        tableMap = new RenameMap<string, ColumnCollection>();
                        tableMap.X(table.GetName().ToLower(), info);
                        resultParser = ColumnMetadataVisitor.CreateSchemaParser(info, table.GetName(), false);
                    } else {
                        tableMap = connection.BuildTableMap(parser.GetStatement());
                        if (parser.GetSelect() != null && parser.GetSelect().IsAsteriskQuery()) {
                            resultParser = AsteriskExpander.e(parser, tableMap, null);
                        } else if (parser.GetGetDeleted() != null) {
                            // For GetDeleted the first row's DELETEBY value names the key columns.
                            // If ExpressionUtil.jj splits it into "Id" and "Name" for table
                            // Orders, the parsed text is "SELECT [Id], [Name] FROM [Orders]".
                            CharBuffer columns = new CharBuffer();
                            if (rows.K() > 0) {
                                string deleteBy = rows.LN(0).OH("DELETEBY");
                                if (!ExpressionUtil.qV(deleteBy)) {
                                    string[] keys = ExpressionUtil.jj(deleteBy, true, ',');
                                    for (int i = 0; i < keys.Length; i++) {
                                        string key = keys[i];
                                        if (columns.b() > 0) {
                                            columns.cw(", ");
                                        }
                                        columns.cw("[").cw(key).cw("]");
                                    }
                                }
                            }
                            string tableName = table.GetName();
                            if (columns.b() > 0) {
                                resultParser = EvdeFen.Sql.SqlParser.Parse("SELECT " + columns.ToString() + " FROM [" + tableName + "]");
                            } else {
                                // With no DELETEBY keys, the columns come from the table map entry
                                // keyed by the lowercased table name.
                                resultParser = ColumnMetadataVisitor.BuildSchemaParser(tableMap.h(tableName.ToLower()), tableName, true, parser.GetStatement());
                            }
                        } else {
                            resultParser = parser;
                        }
                    }
                    // The binder is primed with the original parser before the visitor is built
                    // from it.
                    ColumnBinder binder = new ColumnBinder(connection);
                    binder.Y(parser, null);
                    visitor = new ColumnMetadataVisitor(connection, binder, table.GetCatalog(), table.GetSchema(), table.GetName(), tableMap);
                } else if (StringUtil2.e(schemaMode, "FullSchema")) {
                    visitor = new SchemaColumnSource(connection, table.GetName(), rows, schemaRows);
                    resultParser = ColumnMetadataVisitor.BuildSchemaParser(((SchemaColumnSource)visitor).h(), table.GetName(), false, parser.GetStatement());
                } else {
                    string code = "";
                    string message = "Keyword not supported: '{0}'";
                    object[] args = new object[1];
                    args[0] = schemaMode;
                    throw new LogException(code, Localizer.T(message, args));
                }
                // The visitor runs only when the chosen parser has a select to attach column
                // metadata to.
                if (resultParser.GetSelect() != null) {
                    resultParser.GetSelect().Accept(visitor);
                }
                bool fullColumnNames = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsFullColumnNameForJoins, false);
                bool aliasAsPrefix = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsTableAliasAsPrefix, true);
                bool isJoin = (parser.GetStatement() != null) && parser.GetStatement().IsJoinQuery();
                // Row-returning results report -1 rows affected and keep the cursor as the page
                // source for further pages.
                PagedResultSet resultSet = new PagedResultSet(resultParser.GetStatement(), connection, (CommandExecutor)null);
                resultSet.SetRows(rows);
                resultSet.SetPageSource(cursor);
                resultSet.SetRowsAffected(-1);
                resultSet.SetIgnoreErrors(CacheRules.n(commandFlags));
                resultSet.SetAliasLookupDisabled(fullColumnNames);
                resultSet.SetUseTableAlias(aliasAsPrefix);
                resultSet.SetQualifyColumns(isJoin);
                resultSet.PrepareCache();
                return resultSet;
            }
            // Counts LastResultInfo rows whose Success value is a boolean true. A non-bool or
            // false value is not counted.
            if (MetadataReader.PQ(parser.GetStatement())) {
                ResultCache cache = connection.GetSqlBuilder();
                EvdeFen.Sql.IResultSet lastResult = cache.M("LastResultInfo");
                int successIndex = new ColumnCollection(lastResult.GetMetadata()).T("Success", null);
                int successCount = 0;
                while (lastResult.Next()) {
                    object value = lastResult.GetValue(successIndex, 3);
                    if (value is bool && (bool)value) {
                        successCount++;
                    }
                }
                return new RowCountResult((ColumnList<IPropertyBag>)null, successCount);
            }
            // An empty row list is passed as null.
            return new RowCountResult(rows.K() > 0 ? rows : null, affectedRows);
        }

        protected internal EvdeFen.Sql.IResultSet CreateResultSet(EvdeFen.Sql.SQLQuery query, int commandFlags, IQueryCursor cursor) {
            EvdeFen.Sql.SqlParser parser = query.GetQuery();
            // ResolveTargetTable falls back to "DUMMY", but the statement's GetTable can still
            // return null, which is what the next check covers.
            EvdeFen.Sql.SqlTable table = ResolveTargetTable(parser, query.GetCommandType());
            // -1 means rows affected are unknown. It becomes 0 only when a MissingKeyException is
            // absorbed for an update, insert or delete.
            int affectedRows = -1;
            if (table == null) {
                table = new EvdeFen.Sql.SqlTable("DUMMY");
            }
            ColumnList<IPropertyBag> rows = null;
            try {
                rows = cursor.ReadWithFallback();
            } catch (MissingKeyException ex) {
                if (connection.GetBooleanProperty("ThrowsKeyNotFound", false)) {
                    throw ex;
                }
                rows = new ColumnList<IPropertyBag>();
                if (parser.GetStatement() != null && (parser.GetUpdate() != null || parser.GetInsert() != null || parser.GetDelete() != null)) {
                    affectedRows = 0;
                }
            }
            // Non-null only for statements that PQ accepts. In that case it is returned as is and
            // the code below is skipped.
            PagedResultSet resultSet = CreateLastResultInfoSet(parser.GetStatement(), table, query.GetBatchId());
            if (resultSet == null) {
                ColumnList<IPropertyBag> schemaRows = cursor.GetRows();
                if (rows != null && rows.K() > 0) {
                    // If the first row carries "@affectedrows", its value is parsed with
                    // ExpressionUtil.qq using -1 as the fallback. The row is then removed so it is
                    // not returned as data. For example, "5" gives 5 rows affected and leaves only
                    // the data rows.
                    string affectedValue = rows.LN(0).OH("@affectedrows");
                    if (!ExpressionUtil.qV(affectedValue)) {
                        affectedRows = ExpressionUtil.qq(affectedValue, -1);
                        rows.RemoveAt(0);
                    }
                }
                EvdeFen.Sql.SqlQueryStatement select = null;
                RenameMap<string, ColumnCollection> tableMap = null;
                bool selectsColumns = false;
                EvdeFen.Sql.ISqlQueryVisitor visitor;
                // Non-empty schema rows from the cursor take precedence over anything parsed from
                // the query text.
                if (schemaRows != null && schemaRows.K() > 0) {
                    selectsColumns = true;
                    visitor = new SchemaColumnSource(connection, table.GetName(), rows, schemaRows);
                    select = ColumnMetadataVisitor.BuildSchemaParser(((SchemaColumnSource)visitor).h(), table.GetName(), false, parser.GetStatement()).GetSelect();
                } else {
                    if (parser.GetSelect() != null) {
                        tableMap = connection.BuildTableMap(parser.GetStatement());
                        selectsColumns = true;
                        if (parser.GetSelect().IsAsteriskQuery()) {
                            select = AsteriskExpander.e(parser, tableMap, null).GetSelect();
                        } else {
                            select = parser.GetSelect();
                        }
                    } else if (parser.GetGetDeleted() != null) {
                        tableMap = connection.BuildTableMap(parser.GetStatement());
                        CharBuffer columns = new CharBuffer();
                        if (rows.K() > 0) {
                            string deleteBy = rows.LN(0).OH("DELETEBY");
                            if (!ExpressionUtil.qV(deleteBy)) {
                                string[] keys = ExpressionUtil.jj(deleteBy, true, ',');
                                for (int i = 0; i < keys.Length; i++) {
                                    string key = keys[i];
                                    if (columns.b() > 0) {
                                        columns.cw(", ");
                                    }
                                    columns.cw("[").cw(key).cw("]");
                                }
                            }
                        }
                        string tableName = table.GetName();
                        if (columns.b() > 0) {
                            select = EvdeFen.Sql.SqlParser.Parse("SELECT " + columns.ToString() + " FROM [" + tableName + "]").GetSelect();
                        } else {
                            select = ColumnMetadataVisitor.BuildSchemaParser(tableMap.h(tableName.ToLower()), tableName, true, parser.GetStatement()).GetSelect();
                        }
                    } else if (MetadataReader.F(query, connection)) {
                        ColumnCollection info = cursor.GetInfo();
                        if (info.r() > 0) {
                            tableMap = new RenameMap<string, ColumnCollection>();
                            tableMap.X(table.GetName().ToLower(), info);
                            select = ColumnMetadataVisitor.CreateSchemaParser(info, table.GetName(), false).GetSelect();
                        } else {
                            select = null;
                        }
                    } else {
                        // Statements without a result shape are recorded through RecordResult.
                        // Clearing select and rows makes the result set below carry only the
                        // rows-affected count.
                        this.RecordResult(table, rows, affectedRows, query.GetBatchId());
                        select = null;
                        rows = null;
                    }
                    if (select != null) {
                        ColumnBinder binder = new ColumnBinder(connection);
                        binder.Y(parser, null);
                        visitor = new ColumnMetadataVisitor(connection, binder, table.GetCatalog(), table.GetSchema(), table.GetName(), tableMap);
                    } else {
                        visitor = null;
                    }
                }
                if (select != null && visitor != null) {
                    select.Accept(visitor);
                }
                // With ShowAPICallColumn on, the connection's pseudo columns are appended. This
                // happens only when the query as originally written, re-parsed here, is a SELECT *
                // and not the expanded select.
                if (selectsColumns && connection.GetBooleanProperty("ShowAPICallColumn", false)) {
                    if (parser != null && parser.GetOriginal() != null) {
                        EvdeFen.Sql.SqlParser original = EvdeFen.Sql.SqlParser.Parse(parser.GetOriginal());
                        if (original.GetSelect() != null && original.GetSelect().IsAsteriskQuery()) {
                            select.SetColumns(AddPseudoColumns(select.GetColumns()));
                        }
                    }
                }
                bool fullColumnNames = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsFullColumnNameForJoins, false);
                bool aliasAsPrefix = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ADOOpsTableAliasAsPrefix, true);
                bool isJoin = (parser.GetStatement() != null) && parser.GetStatement().IsJoinQuery();
                resultSet = new PagedResultSet((EvdeFen.Sql.SqlStatement)select, connection, (CommandExecutor)null);
                resultSet.SetRows(rows);
                resultSet.SetPageSource(cursor);
                resultSet.SetRowsAffected(affectedRows);
                resultSet.SetIgnoreErrors(CacheRules.n(commandFlags));
                resultSet.SetAliasLookupDisabled(fullColumnNames);
                resultSet.SetUseTableAlias(aliasAsPrefix);
                resultSet.SetQualifyColumns(isJoin);
                // Registering this object lets OnNextPage refresh the NextPageToken record each
                // time the result set moves to a new page.
                resultSet.AddNextPageWatcher(this);
                // Sets the token record for the first page, since OnNextPage only covers later
                // pages.
                if (connection.GetBooleanProperty("ShowAPICallColumn", false)) {
                    ApplyNextPageToken(resultSet);
                }
                resultSet.PrepareCache();
            }
            return resultSet;
        }

        /// <summary>
        /// Puts the cursor's CurrentToken into a fresh record under "NextPageToken" and makes it
        /// the current record. A result set with no page source is left unchanged.
        /// </summary>
        private void ApplyNextPageToken(PagedResultSet resultSet) {
            IQueryCursor source = resultSet.GetPageSource();
            if (source != null) {
                IPropertyBag record = RowFactory.Y();
                record.Lm("NextPageToken", source.CurrentToken());
                resultSet.SetCurrentRecord(record);
            }
        }

        /// <summary>
        /// Returns null unless PQ accepts the statement. Otherwise it counts true Success values in
        /// the cached LastResultInfo result. It returns an empty result set whose rows affected is
        /// that count and records the count for the table and batch.
        /// </summary>
        private PagedResultSet CreateLastResultInfoSet(EvdeFen.Sql.SqlStatement statement, EvdeFen.Sql.SqlTable table, string batchId) {
            if (!MetadataReader.PQ(statement)) {
                return null;
            }
            ResultCache cache = connection.GetSqlBuilder();
            EvdeFen.Sql.IResultSet lastResult = cache.M("LastResultInfo");
            int successIndex = new ColumnCollection(lastResult.GetMetadata()).T("Success", null);
            int successCount = 0;
            while (lastResult.Next()) {
                object value = lastResult.GetValue(successIndex, 3);
                if (value is bool && (bool)value) {
                    successCount++;
                }
            }
            PagedResultSet resultSet = new PagedResultSet((ColumnList<IPropertyBag>)null, (EvdeFen.Sql.SqlStatement)null, (HiveConnection)null, (CommandExecutor)null);
            resultSet.SetRowsAffected(successCount);
            this.RecordResult(table, null, successCount, batchId);
            return resultSet;
        }

        /// <summary>
        /// For command type 4 the table is the third token of the original text. Other types take
        /// the statement's table. A short token list or a missing statement gives a "DUMMY" table.
        /// </summary>
        private EvdeFen.Sql.SqlTable ResolveTargetTable(EvdeFen.Sql.SqlParser parser, int commandType) {
            if (commandType == 4) {
                EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(parser.GetOriginal());
                string[] tokens = SqlTokenHelper.d(tokenizer);
                if (tokens.Length >= 3) {
                    return new EvdeFen.Sql.SqlTable(tokens[2]);
                }
            } else if (parser.GetStatement() != null) {
                return parser.GetStatement().GetTable();
            }
            return new EvdeFen.Sql.SqlTable("DUMMY");
        }

        /// <summary>
        /// Hands the table, batch id, rows and count to the connection's session state through u.
        /// </summary>
        private void RecordResult(EvdeFen.Sql.SqlTable table, ColumnList<IPropertyBag> rows, int affectedRows, string batchId) {
            ResultDecorator decorator = connection.GetSessionState();
            decorator.u(table, batchId, rows, affectedRows);
        }

        /// <summary>
        /// Appends each pseudo column to the given collection in place and returns that same
        /// collection. Each column is marked IsExtraColumn, with its original name kept.
        /// </summary>
        private EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> AddPseudoColumns(EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumn> columns) {
            EvdeFen.Sql.ColumnInfo[] pseudoColumns = connection.GetPseudoColumns();
            for (int i = 0; i < pseudoColumns.Length; i++) {
                EvdeFen.Sql.ColumnInfo info = pseudoColumns[i];
                EvdeFen.Sql.SqlColumn column = new EvdeFen.Sql.SqlGeneralColumn(info.GetColumnName());
                EvdeFen.Sql.SqlColumnMeta meta = new EvdeFen.Sql.SqlColumnMeta(info);
                meta.IsExtraColumn = true;
                meta.OriginalName = info.GetColumnName();
                column.SetMetadata(meta);
                columns.Add(column);
            }
            return columns;
        }

        /// <summary>
        /// Builds a request and scope, wraps them in the executor from the overridable
        /// CreateQueryResult and runs it with QueryRunner. The executor's rows are returned only
        /// when no error was reported.
        /// </summary>
        protected internal ColumnList<IPropertyBag> RunQueryPipeline(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int commandFlags, object state, OrderedMap options, int operation, CallKind kind) {
            ChangeTracker tracker = new ChangeTracker();
            QueryRequest request = new QueryRequest(query, parameters, commandFlags, state, operation, kind, options);
            IVariableScope scope = GetQueryPipeline().i(request, tracker);
            IFieldList executor = CreateQueryResult(scope, state, options);
            QueryRunner runner = new QueryRunner(connection, executor);
            runner.yP();
            ColumnList<ExecutionError> errors = runner.b();
            // Only the first reported error is thrown, and the others are dropped.
            if (errors.K() > 0) {
                throw errors.LN(0);
            }
            return executor.yt();
        }

        /// <summary>
        /// Only null is replaced by the connection's catalog. An empty string is returned
        /// unchanged.
        /// </summary>
        protected internal string GetCatalogOrDefault(string catalog) {
            if (catalog == null) {
                catalog = connection.GetCatalogName();
            }
            return catalog;
        }

        /// <summary>
        /// Only null is replaced by the connection's schema name. An empty string is returned
        /// unchanged.
        /// </summary>
        protected internal string GetSchemaOrDefault(string schema) {
            if (schema == null) {
                schema = connection.GetSchemaName();
            }
            return schema;
        }

        /// <summary>
        /// One trailing '/' and then a trailing "db.rsc" are cut from the base with StringUtil2.i.
        /// A relative path starting with '/' is appended directly. Otherwise a '/' separator is
        /// added, unless ExpressionUtil.qV reports true for the base, in which case only the
        /// relative path is returned.
        /// </summary>
        protected internal static string CombinePath(string basePath, string relativePath) {
            if (basePath.EndsWith("/")) {
                basePath = StringUtil2.i(basePath, 0, basePath.Length - 1);
            }
            if (basePath.EndsWith("db.rsc")) {
                basePath = StringUtil2.i(basePath, 0, basePath.Length - "db.rsc".Length);
            }
            if (relativePath.StartsWith("/")) {
                return basePath + relativePath;
            }
            if (!ExpressionUtil.qV(basePath)) {
                return basePath + "/" + relativePath;
            }
            return relativePath;
        }

        /// <summary>
        /// Treats pairs as a flat list alternating key and value. An existing key, matched
        /// case-insensitively, has its value replaced at the next position, and a new key is
        /// appended with its value. Nothing happens when qV reports true for either the key or the
        /// value.
        /// </summary>
        protected internal static void AddKeyValuePair(ColumnList<string> pairs, string key, string value) {
            if (!ExpressionUtil.qV(key) && !ExpressionUtil.qV(value)) {
                if (pairs == null) {
                    pairs = new ColumnList<string>();
                }
                int index = FindKeyIndex(pairs, key);
                if (index > -1) {
                    pairs.l(index + 1, value);
                } else {
                    pairs.Add(key);
                    pairs.Add(value);
                }
            }
        }

        /// <summary>
        /// Checks only even positions, where keys sit, and compares with OrdinalIgnoreCase. For
        /// example, in ["Host","a","port","b"] the key "PORT" returns 2. A missing key returns -1.
        /// </summary>
        protected internal static int FindKeyIndex(ColumnList<string> pairs, string key) {
            int count = pairs.K();
            for (int i = 0; i < count; i += 2) {
                string entry = pairs.LN(i);
                if (key.Equals(entry, System.StringComparison.OrdinalIgnoreCase)) {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Default executor that RunQueryPipeline runs. Subclasses can override it to change how
        /// the pipeline is executed.
        /// </summary>
        public virtual IFieldList CreateQueryResult(IVariableScope scope, object state, OrderedMap options) {
            return new DefaultQueryExecutor(GetQueryPipeline(), scope, state, options);
        }

        /// <summary>
        /// The UseNewHttpApi option chooses HttpQueryExecutor. Without it, HttpV2QueryExecutor is
        /// used, which also receives the query.
        /// </summary>
        internal virtual IFieldList CreateHttpQueryResult(IVariableScope scope, object state, EvdeFen.Sql.SQLQuery query, OrderedMap options, IResponseSink sink) {
            if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.UseNewHttpApi, false)) {
                return new HttpQueryExecutor(GetQueryPipeline(), scope, state, options, sink);
            }
            return new HttpV2QueryExecutor(GetQueryPipeline(), scope, state, options, query, sink);
        }

        /// <summary>
        /// The PagingMode policy defaults to OffPolicy. When it resolves to On, a PageFetcher is
        /// built on a scope with no tracker. Otherwise a SequentialPageReader is built on a scope
        /// with a new ChangeTracker.
        /// </summary>
        internal Pager CreatePager(EvdeFen.Sql.SQLQuery query, QueryRequest request) {
            ParallelismPolicy policy = (ParallelismPolicy)SqlDialectRegistry.ConfigurationStore.GetConfigAsObject(EvdeFen.Sql.DbOptions.PagingMode, ParallelismPolicy.OffPolicy);
            Pager pager;
            if (policy.ResolveParallelism(connection, query) == ParallelismPolicy.On) {
                IVariableScope scope = GetQueryPipeline().i(request, null);
                pager = new PageFetcher(this, connection, scope, request.g(), request.u(), request.n(), request.p());
            } else {
                ChangeTracker tracker = new ChangeTracker();
                IVariableScope scope = GetQueryPipeline().i(request, tracker);
                pager = new SequentialPageReader(this, connection, scope, request.g(), request.u(), request.n(), request.p());
            }
            return pager;
        }

        /// <summary>
        /// Client-side paging applies only when both the ClientPagingMode option and the
        /// UseClientSidePaging connection property are true. A select with an offset above 0 then
        /// uses one pager. Any other query combines the CreatePager result with an extra
        /// PageFetcher in a CompositePager.
        /// </summary>
        internal IQueryCursor CreateSlicedResult(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int commandFlags, int operation, string requestTag, OrderedMap options) {
            QueryRequest request = new QueryRequest(query, parameters, commandFlags, requestTag, operation, CallKind.Query, options);
            IQueryCursor cursor;
            if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.ClientPagingMode) && connection.GetBooleanProperty("UseClientSidePaging", false)) {
                EvdeFen.Sql.SqlQueryStatement select = query.GetQuery().GetSelect();
                if (select != null && select.GetOffset() > 0) {
                    cursor = CreatePager(query, request);
                } else {
                    Pager pager = CreatePager(query, request);
                    IVariableScope scope = GetQueryPipeline().i(request, null);
                    Pager fetcher = new PageFetcher(this, connection, scope, request.g(), request.u(), request.n(), request.p());
                    cursor = new CompositePager(pager, fetcher);
                }
            } else {
                cursor = CreatePager(query, request);
            }
            return cursor;
        }

        /// <summary>
        /// Creates the pipeline on first call with the connection current at that moment, and
        /// reuses it after that.
        /// </summary>
        internal QueryPipeline GetQueryPipeline() {
            if (this.queryPipeline == null) {
                this.queryPipeline = new QueryPipeline(connection, this);
            }
            return this.queryPipeline;
        }

        internal static ConfigOption GenerateSchemaFilesOption = new ConfigOption(1, "GenerateSchemaFiles");
    }
}
namespace Licensing {
    /// <summary>
    /// Keeps pages in the order they were added and releases the oldest once more than maxPageCount
    /// are held. Released pages stay in the list, and evictionIndex marks the first one not yet
    /// released. For example, with a maximum of 5, adding a seventh page releases pages 0 and 1 and
    /// sets evictionIndex to 2.
    /// </summary>
    internal sealed class PageCacheManager {
        private ColumnList<CachedPage> pages;
        private int maxPageCount;
        private int evictionIndex;

        public PageCacheManager() {
            // The MaxCachePageCount setting defaults to 5 pages.
            this.maxPageCount = SqlDialectRegistry.ConfigurationStore.GetConfigAsInteger(EvdeFen.Sql.DbOptions.MaxCachePageCount, 5);
            pages = new ColumnList<CachedPage>();
            evictionIndex = 0;
        }

        public int GetEvictionIndex() {
            return evictionIndex;
        }

        /// <summary>
        /// Evicts immediately. Shrinking the maximum from 5 to 2 with five pages releases indexes 0
        /// to 2. Raising it later does not restore released pages, and a value of 0 or less turns
        /// eviction off.
        /// </summary>
        public void SetMaxPageCount(int count) {
            this.maxPageCount = count;
            this.EvictPages();
        }

        public int GetMaxPageCount() {
            return this.maxPageCount;
        }

        public void AddPage(CachedPage page) {
            pages.Add(page);
            this.EvictPages();
        }

        /// <summary>
        /// Can return a page that has already been released, because eviction does not remove pages
        /// from the list.
        /// </summary>
        public CachedPage GetPage(int index) {
            return pages.LN(index);
        }

        public int GetPageCount() {
            return pages.K();
        }

        /// <summary>
        /// Starts at evictionIndex so each page is released at most once. It releases up to count
        /// minus maxPageCount and moves the index past each released page.
        /// </summary>
        private void EvictPages() {
            if (this.maxPageCount > 0) {
                for (int i = evictionIndex; i < GetPageCount() - this.maxPageCount; i++) {
                    pages.LN(i).Release();
                    evictionIndex = i + 1;
                }
            }
        }
    }
}
namespace Licensing {
    /// <summary>
    /// Page stored by PageCacheManager, which calls Release when the page falls outside the kept
    /// window.
    /// </summary>
    internal abstract class CachedPage {
        protected CachedPage() {
        }

        public abstract void Release();

        public abstract int GetCachedSize();
    }
}
