/*
 * Queues INSERT, UPDATE, DELETE and UPSERT statements as a batch. Each one is rewritten into an
 * insert of its column values into a temp table named after the target table and operation, and
 * that insert runs at once. ExecuteBatch then runs one set-based statement per group in the fixed
 * order insert, upsert, update, delete, and copies per-row outcomes from the session's
 * "LastResultInfo" into each BatchEntry. Batches, Entries and ParserCache are shared state that
 * ClearBatch resets; after a batch has run, the next AddBatch starts a fresh one.
 */
using System;
using System.Data.Common;
using System.Linq;
using System.Runtime.Versioning;
using EvdeFen.Sql;

namespace Licensing
{
    internal class BatchOperationManager : IBatchOperationMgr
    {
        protected internal HiveConnection Session;
        /// <summary>
        /// Groups keyed by BatchGroup.GetKey, one per temp table.
        /// </summary>
        protected internal RenameMap<string, BatchGroup> Batches;
        protected internal RenameMap<string, SqlParser> ParserCache;
        /// <summary>
        /// Every queued entry in AddBatch order since the last clear; the return array of
        /// ExecuteBatch and the index getters use these positions.
        /// </summary>
        protected internal ColumnList<BatchEntry> Entries;
        /// <summary>
        /// Set only after ExecuteBatch succeeds. It makes a repeated ExecuteBatch return an empty
        /// array and makes the next AddBatch clear the batch first.
        /// </summary>
        protected internal bool IsExecuted;
        /// <summary>
        /// Starts at 1 and grows after every ExecuteBatch that passes the IsExecuted check, whether
        /// it succeeds or fails; ExecuteGroups passes its text to each group command.
        /// </summary>
        protected internal int ExecutionCount = 1;

        public BatchOperationManager(HiveConnection conn) {
            this.Session = conn;
            Batches = new RenameMap<string, BatchGroup>();
            ParserCache = new RenameMap<string, SqlParser>();
            Entries = new ColumnList<BatchEntry>();
            IsExecuted = false;
        }

        public void AddBatch(SqlParser psql)
        {
            // Without parameters the temp-table insert runs with a null parameter collection.
            AddBatch(psql, null);
        }

        public virtual void AddBatch(SqlParser psql, QueryParameterCollection p)
        {
            // Validation runs before anything else, so a rejected statement neither clears an
            // executed batch nor queues anything.
            ValidateStatement(psql, Session);

            // Adding after a successful ExecuteBatch starts a new batch instead of appending to
            // the old one.
            if (IsExecuted == true) {
                ClearBatch();
            }

            // The type code selects the group statement in BatchGroup.BuildStatement, and the
            // prefix keeps the temp tables for different operations on one table apart.
            int operationType;
            String prefix;
            SqlStatement sqlStatement = psql.GetStatement();
            if (sqlStatement is SqlInsertStatement)
            {
                operationType = 1;
                prefix = "@INSERT";
            }
            else if (sqlStatement is SqlUpdateStatement)
            {
                operationType = 2;
                prefix = "@UPDATE";
            }
            else if (sqlStatement is SqlDeleteStatement)
            {
                operationType = 3;
                prefix = "@DELETE";
            }
            else if (sqlStatement is SqlUpsertStatement)
            {
                operationType = 4;
                prefix = "@UPSERT";
            }
            else
            {
                // Any other statement kind is rejected with its original text in the message.
                throw new Exception(Localizer.T("The query cannot be executed: {0} is not supported.", new object[] { psql.GetOriginal() }));
            }

            // Create a temporary table through which we'll import the data.
            string catalog = null, schema = null, tempName = null;

            // The temp table keeps the original catalog and schema, and each part is copied only
            // when ExpressionUtil.qV reports false for it. Example: table Orders with an update
            // gives the temp name "Orders@UPDATE#Temp".
            SqlTable origTable = psql.GetStatement().GetTable();
            if (origTable != null && !ExpressionUtil.qV(origTable.GetCatalog()))
            {
                catalog = origTable.GetCatalog();
            }
            if (origTable != null && !ExpressionUtil.qV(origTable.GetSchema()))
            {
                schema = origTable.GetSchema();
            }
            if (origTable != null && !ExpressionUtil.qV(origTable.GetName()))
            {
                tempName = origTable.GetName() + prefix + "#Temp";
            }

            SqlTable tempTable = new SqlTable(catalog, schema, tempName);
            SqlParser insert;
            try {
                CharBuffer columns = new CharBuffer();
                CharBuffer values = new CharBuffer();

                // For an update this collects the SET columns and then the WHERE key columns; for
                // a delete only the WHERE columns, so key values also land in the temp table.
                GetColumnsValues(psql, columns, values);

                CharBuffer sql = new CharBuffer();
                sql.cw("INSERT INTO ").cw(tempTable.GetFullName('[', ']')).cw(" (").cw(columns.ToString()).cw(") VALUES (").cw(values.ToString()).cw(")");

                // Repeating the same parameterized statement yields the same SQL text, because
                // parameter names rather than values are written, so the cached parser is reused.
                insert = SafeParse(sql.ToString());

            } catch (Exception e) {
                // The rethrown exception carries only the text from ExceptionText.e, not the
                // original as inner exception.
                throw new Exception(ExceptionText.e(e));
            }

            String tableString;
            // A new group is built on every call but kept only when its key is new; otherwise the
            // stored group, with its first original table, receives the entry.
            BatchGroup bopTable = new BatchGroup(origTable, tempTable, operationType);
            tableString = bopTable.GetKey();
            if (Batches.ContainsKey(tableString))
            {
                bopTable = Batches.h(tableString);
            }
            else
                Batches.X(tableString, bopTable);

            // Store the insert query so that we can later
            // evaluate and assign put them back.
            BatchEntry queryObj = new BatchEntry(insert, p);
            // The entry goes both to its group, for result matching, and to Entries, for the
            // overall return order.
            bopTable.AddEntry(queryObj);
            Entries.Add(queryObj);

            // Now execute the insert
            CommandExecutor pool = new SqlCommandExecutor();
            pool.h(Session);
            pool.PQ(insert);
            pool.V(1);
            pool.tP();
            pool.m = 1;

            IResultSet rset = null;
            // Any result set is closed and the executor's tA is called in finally, whether or not
            // the insert failed.
            try {
                rset = pool.Pv(p);
            } catch (Exception e) {
                throw new Exception(ExceptionText.e(e));
            } finally {
                if (rset != null)
                {
                    rset.Close();
                }
                pool.tA();
            }

            // Column names are recorded only after the insert succeeded; when it throws, the entry
            // is already in its group and in Entries, but its columns are not recorded.
            bopTable.IncrementExecutions();
            foreach (SqlColumn sc in insert.GetInsert().GetColumns())
            {
                bopTable.AddColumnName(sc.GetColumnName());
            }
        }

        /// <summary>
        /// Each group's temp table is handed to the session's SQL builder. Errors there are
        /// swallowed so that the collections and IsExecuted are reset in finally regardless.
        /// </summary>
        public void ClearBatch() {
            try {
                if (Batches != null) {
                    PIN iter = Batches.T();
                    ResultCache resultCache = Session.GetSqlBuilder();
                    while (iter.cm())
                    {
                        String tableString = (String)iter.OZ();
                        BatchGroup table = Batches.h(tableString);
                        if ((!(table == null)) && (!(table.GetTempTable() == null)))
                            resultCache.p(table.GetTempTable());
                    }
                }
            } catch (Exception) {
                //- do nothing
            } finally {
                Batches.Clear();
                ParserCache.Clear();
                Entries.Clear();
                IsExecuted = false;
            }
        }

        public int[] ExecuteBatch()
        {
            // A second call without a new AddBatch executes nothing.
            if (IsExecuted == true) {
                return new int[0];
            }

            bool restoreAutoCommit = false;
            try {
                // disable auto-commit if the driver supports it
                if (Session.GetBooleanProperty("DisableAutoCommitInBatch", true) && GetAutoCommit()) {
                    restoreAutoCommit = SetAutoCommit(false);
                }
            } catch (Exception e) {
                Session.LogMessage(e.Message, 2);
            }

            try {
                // Groups run in this fixed order, not in the order they were added: an update
                // queued before an insert on the same table still runs after it.
                ExecuteGroups(1);
                ExecuteGroups(4);
                ExecuteGroups(2);
                ExecuteGroups(3);

                // Commits only when this method itself turned auto-commit off.
                if (restoreAutoCommit) {
                    Session.CommitWork();
                }

                int numOperations = 0;
                if (Entries != null) {
                    numOperations = Entries.K();
                }
                // Values follow Entries order. Example: three statements where the second one's
                // row failed give [1, 0, 1].
                int[] retValues = new int[numOperations];
                for (int i = 0; i < numOperations; i++)
                {
                    retValues[i] = ((BatchEntry)Entries.LN(i)).GetAffectedRows();
                }

                IsExecuted = true;
                return retValues;
            } catch (Exception e) {
                // Errors from a group's own statement are caught and recorded per entry inside
                // ExecuteGroups, so this path handles exceptions raised outside that step; it
                // rolls back and rethrows tagged "Batch".
                Session.RollbackWork();
                throw new LogException("Batch", ExceptionText.e(e), e);
            } finally {
                ExecutionCount++;
                if (restoreAutoCommit) {
                    // Auto-commit is turned back on after the commit or the rollback.
                    SetAutoCommit(true);
                }
            }
        }

        /// <summary>
        /// Indices follow AddBatch order since the last clear; an out-of-range index gives 0
        /// instead of throwing.
        /// </summary>
        public int GetBatchAffectedRows(int index)
        {
            int retValue = 0;
            if ((index > -1) && (index < Entries.K()))
            {
                retValue = ((BatchEntry)Entries.LN(index)).GetAffectedRows();
            }

            return retValue;
        }

        /// <summary>
        /// Returns null both for an out-of-range index and for an entry that succeeded.
        /// </summary>
        public Exception GetBatchError(int index)
        {
            Exception retValue = null;
            if ((index > -1) && (index < Entries.K()))
            {
                retValue = ((BatchEntry)Entries.LN(index)).GetError();
            }

            return retValue;
        }

        public int GetBatchCount()
        {
            int count = Entries.K();
            return count;
        }

        /// <summary>
        /// Runs the statement of each group with the given type and records every entry's outcome.
        /// A failure of the group statement is caught, logged when verbosity is above 0, and kept
        /// so that it can be applied to all of that group's entries.
        /// </summary>
        protected internal virtual void ExecuteGroups(int operationType) {
            int diagLevel = Session.GetVerbosity();
            BatchGroup[] tables = GetGroupsOfType(operationType);
            foreach (BatchGroup table in tables)
            {
                String querySql = null;
                CommandExecutor command = null;
                Exception exception = null;

                try
                {
                    querySql = table.BuildStatement();
                    command = new CommandFactory().N(Session, 1, querySql);
                    command.u(string.Concat(ExecutionCount));
                    command.Pv(null);
                }
                catch (Exception e)
                {
                    exception = e;
                    if (diagLevel > 0)
                    {
                        Session.LogMessage(ExceptionText.e(e), 0);
                    }
                }
                finally {
                    if (command != null)
                    {
                        command.tA();
                    }
                }

                ResultCache resultCache = Session.GetSqlBuilder();
                IPropertyBag[] resultInfoArray;
                // When resultCache.l reports false for "LastResultInfo", the array stays empty and
                // every entry in the group gets 0 rows.
                if (resultCache.l("LastResultInfo"))
                {
                    resultInfoArray = resultCache.W("LastResultInfo");
                }
                else
                {
                    resultInfoArray = new IPropertyBag[0];
                }
                BatchEntry[] queryObjs = table.GetEntries();

                for (int j = 0; j < queryObjs.Length; j++)
                {
                    Exception qobjException = null;
                    
                    BatchEntry qObj = (queryObjs[j]);
                    int rows = 0;
                    // Entry j reads result info j; a missing or null info leaves 0 rows and no
                    // per-row error. Rows becomes 1 only when ExpressionUtil.qn returns true for
                    // the "Success" value with default false.
                    if ((j < resultInfoArray.Length) && (resultInfoArray[j] != null))
                    {
                        if (ExpressionUtil.qn(resultInfoArray[j].OH("Success"), false))
                        {
                            rows = 1;
                        }

                        String message = resultInfoArray[j].OH("ErrorMessage");
                        String errorCode = resultInfoArray[j].OH("ErrorStatusCode");
                        // The error code falls back to "BatchException", and a per-row exception
                        // is built only when the message passes the ExpressionUtil.qV check.
                        errorCode = ExpressionUtil.qV(errorCode) ? "BatchException" : errorCode;
                        if (!ExpressionUtil.qV(message))
                        {
                            qobjException = Localizer.a(errorCode, message, new object[0]);
                        }
                    }
                    // A group-level failure takes precedence, so every entry of that group then
                    // gets the same exception.
                    Exception entryException = exception != null ? exception : qobjException;

                    qObj.SetAffectedRows(rows);
                    qObj.SetError(entryException);
                    if ((diagLevel > 0) && (entryException != null))
                    {
                        Session.LogMessage(ExceptionText.e(entryException), 0);
                    }
                }
            }
        }

        /// <summary>
        /// Walks Batches with its iterator and looks up each group by key, collecting those whose
        /// operation type equals type.
        /// </summary>
        protected internal BatchGroup[] GetGroupsOfType(int type) {
            ColumnList<BatchGroup> list = new ColumnList<BatchGroup>();
            if (Batches != null) {
                PIN iter = Batches.T();
                while (iter.cm())
                {
                    String tableString = (String)iter.OZ();
                    BatchGroup table = Batches.h(tableString);
                    if (table.GetOperationType() == type)
                    {
                        list.Add(table);
                    }
                }
            }

            BatchGroup[] retTables = list.d(typeof(BatchGroup));
            return retTables;
        }

        /// <summary>
        /// Statement columns are written first and WHERE criteria second into the same two buffers,
        /// so separators continue across both passes.
        /// </summary>
        private static void GetColumnsValues(SqlParser psql, CharBuffer columnBuf, CharBuffer valueBuf) {
            SqlStatement sqlStatement = psql.GetStatement();
            GetColumnsValues(sqlStatement.GetColumns(), columnBuf, valueBuf);
            GetColumnsValues(sqlStatement.GetCriteria(), columnBuf, valueBuf);
        }

        //-only valid for values
        private static void GetColumnsValues(SqlCollection<SqlColumn> sc, CharBuffer columnBuf, CharBuffer valueBuf) {
            SqlCollectionEnum<SqlColumn> iter = sc.GetEnumerator();
            while (iter.MoveNext())
            {
                SqlColumn column = iter.Current;
                // The separator check looks only at columnBuf and then writes ", " into both
                // buffers, keeping column and value positions aligned.
                if (columnBuf.b() > 0)
                {
                    columnBuf.cw(", ");
                    valueBuf.cw(", ");
                }
                columnBuf.cw("[").cw(column.GetColumnName()).cw("]");
                // A parameter column writes its parameter name, so the caller's value is bound
                // when the temp-table insert runs.
                if (column.IsValueParameter())
                {
                    valueBuf.cw(((SqlGeneralColumn)column).GetValueParameterName());
                }
                else
                {
                    SqlValue value = column.EvaluateValue();
                    // A NULL value becomes the keyword NULL; any other value is quoted with
                    // embedded quotes doubled, e.g. O'Brien becomes 'O''Brien', and a null string
                    // becomes ''.
                    if (value.GetValueType() == SqlValueType.NULL)
                    {
                        valueBuf.cw("NULL");
                    }
                    else
                    {
                        valueBuf.cw("'").cw((value.GetValueAsString("") ?? "").Replace("'", "''")).cw("'");
                    }
                }
            }
        }

        private static void GetColumnsValues(SqlConditionNode cn, CharBuffer columnBuf, CharBuffer valueBuf)
        {
            if (cn is SqlCriteria)
            {
                SqlCriteria sc = (SqlCriteria)cn;
                String column = null;
                String param = null;
                SqlValue value = null;

                if (sc.IsLeftParameter())
                {
                    param = ((SqlValueExpression)sc.GetLeft()).GetParameterName();
                }
                else if (sc.GetLeft() is SqlGeneralColumn)
                {
                    column = ((SqlGeneralColumn)sc.GetLeft()).GetColumnName();
                }
                else if (sc.GetLeft() is SqlValueExpression)
                {
                    value = ((SqlValueExpression)sc.GetLeft()).Evaluate();
                }
                else if (sc.GetLeft() is SqlFormulaColumn)
                {
                    value = ((SqlFormulaColumn)sc.GetLeft()).Evaluate();
                }

                if (sc.IsRightParameter())
                {
                    param = ((SqlValueExpression)sc.GetRight()).GetParameterName();
                }
                else if (sc.GetRight() is SqlGeneralColumn)
                {
                    column = ((SqlGeneralColumn)sc.GetRight()).GetColumnName();
                }
                else if (sc.GetRight() is SqlValueExpression)
                {
                    value = ((SqlValueExpression)sc.GetRight()).Evaluate();
                }
                else if (sc.GetRight() is SqlFormulaColumn)
                {
                    value = ((SqlFormulaColumn)sc.GetRight()).Evaluate();
                }

                // A criterion without a column name contributes nothing.
                if (!ExpressionUtil.qV(column))
                {
                    if (columnBuf.b() > 0)
                    {
                        columnBuf.cw(", ");
                        valueBuf.cw(", ");
                    }
                    columnBuf.cw("[").cw(column).cw("]");
                    if (param != null)
                    {
                        valueBuf.cw(param);
                    }
                    else
                    {
                        if (value.GetValueType() == SqlValueType.NULL)
                        {
                            valueBuf.cw("NULL");
                        }
                        else
                        {
                            valueBuf.cw("'").cw((value.GetValueAsString("") ?? "").Replace("'", "''")).cw("'");
                        }
                    }
                }
            }
            else if (cn is SqlCondition)
            {
                SqlCondition scond = (SqlCondition)cn;
                // The walk descends left before right, which sets the order of the columns in the
                // temp-table insert.
                if (scond.GetLeft() is SqlConditionNode)
                {
                    GetColumnsValues((SqlConditionNode)scond.GetLeft(), columnBuf, valueBuf);
                }
                if (scond.GetRight() is SqlConditionNode)
                {
                    GetColumnsValues((SqlConditionNode)scond.GetRight(), columnBuf, valueBuf);
                }
            }
        }

        /// <summary>
        /// Without a data access object auto-commit is reported as off, so ExecuteBatch leaves it
        /// alone.
        /// </summary>
        private bool GetAutoCommit() {
            IDataAccess conn = this.Session.GetDataAccess();
            if (conn != null) {
                return conn.GetAutoCommit();
            }
            return false;
        }

        /// <summary>
        /// Returns whether a data access object existed to receive the setting; ExecuteBatch uses
        /// this to decide on commit and restore.
        /// </summary>
        private bool SetAutoCommit(bool value)
        {
            IDataAccess conn = this.Session.GetDataAccess();
            if (conn != null) {
                conn.SetAutoCommit(value);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Parsers are cached by exact SQL text until ClearBatch, so identical text returns the
        /// same parser instance.
        /// </summary>
        private SqlParser SafeParse(String sql) {
            SqlParser newParser;
            if (ParserCache.ContainsKey(sql))
            {
                newParser = (ParserCache.h(sql));
            }
            else
            {
                newParser = (SqlParser.Parse(sql));
                ParserCache.X(sql, newParser);
            }

            return newParser;
        }

        /// <summary>
        /// Checking is skipped when the GetOfflineOverride flag is set or when
        /// "AllowNonKeyColumnInWhereClause" is true; its default comes from the
        /// AllowUpdatesWithoutKey configuration, else false. Only UPDATE and DELETE are checked
        /// against the table's listed columns.
        /// </summary>
        public static void ValidateStatement(SqlParser psql, HiveConnection driver)
        {
            // Unless we opt out for it, force the user to only specify
            // columns with the column set as part of
            // the WHERE clause.

            bool includeLastLogin = driver.GetOfflineOverride();
            bool allowNonKey = driver.GetBooleanProperty("AllowNonKeyColumnInWhereClause", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.AllowUpdatesWithoutKey, false));

            if (!includeLastLogin && !allowNonKey)
            {
                if ((psql != null) && (psql.GetStatement() != null))
                {
                    if ((StatementType.UPDATE == psql.GetStatementType()) || (StatementType.DELETE == psql.GetStatementType()))
                    {
                        SqlStatement ss = psql.GetStatement();
                        SqlTable st = ss.GetTable();

                        ColumnCollection cs = driver.ListColumnsWithOptions(st.GetCatalog(), st.GetSchema(), st.GetName(), true);
                        ValidatePK(ss.GetCriteria(), cs);
                    }
                }
            }
        }

        private static void ValidatePK(SqlConditionNode cn, ColumnCollection cs)
        {

            if (cn is SqlCriteria)
            {
                bool isPK = false;
                bool isEquals = false;
                bool isConstValue = false;
                String key = "";
                SqlCriteria sc = (SqlCriteria)cn;
                if (sc.GetOperator() == ComparisonType.EQUAL)
                {
                    isEquals = true;
                }
                // The left column is preferred; when both sides are columns, isConstValue stays
                // false and the check fails.
                if (sc.GetLeft() is SqlGeneralColumn)
                {
                    key = ((SqlGeneralColumn)sc.GetLeft()).GetColumnName();
                    if (sc.GetRight() is SqlValueExpression)
                    {
                        isConstValue = true;
                    }
                }
                else if (sc.GetRight() is SqlGeneralColumn)
                {
                    key = ((SqlGeneralColumn)sc.GetRight()).GetColumnName();
                    if (sc.GetLeft() is SqlValueExpression)
                    {
                        isConstValue = true;
                    }
                }
                // A column counts as a key when cs.qn(key) is true, or when the value that cs.AA
                // returns for SchemaKeys.bcc passes ExpressionUtil.qn; a null cs fails every leaf.
                if ((cs != null) && ((ListBase<ColumnInfo>)cs).V(key))
                {
                    if (cs.qn(key))
                    {
                        isPK = true;
                    }
                    else
                    {
                        String tmp = cs.AA(key, SchemaKeys.bcc);
                        if (ExpressionUtil.qn(tmp, false))
                        {
                            isPK = true;
                        }
                    }
                }

                //-if in wrong context, throw exception
                if ((isPK == false) || (isEquals == false) || (isConstValue == false))
                {
                    String context = "";
                    throw Localizer.a(context, Localizer.T("Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", new object[] { key }), new object[0]);
                }
            }
            else if (cn is SqlCondition)
            {
                SqlCondition sc = (SqlCondition)cn;
                // An OR or any other logical operator fails the whole filter, with an empty column
                // name in the message.
                if (sc.GetLogicOp() != SqlLogicalOperator.And)
                {
                    String context = "";
                    throw Localizer.a(context, Localizer.T("Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", new object[] { "" }), new object[0]);
                }
                if (sc.GetLeft() is SqlConditionNode)
                {
                    ValidatePK((SqlConditionNode)sc.GetLeft(), cs);
                }
                if (sc.GetRight() is SqlConditionNode)
                {
                    ValidatePK((SqlConditionNode)sc.GetRight(), cs);
                }
            }
            else
            {
                String context = "";
                throw Localizer.a(context, Localizer.T("Unable to execute the batch query. The filter must only compare primary keys with an '='. The column [{0}] is either not a primary key or not compared with an '='.", new object[] { "" }), new object[0]);
            }
        }

    }
}
