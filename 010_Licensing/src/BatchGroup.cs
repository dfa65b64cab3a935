/*
 * Groups queued batch statements by target table and operation, and turns each group into one
 * set-based SQL statement. BatchOperationManager creates one BatchGroup per temp-table key and
 * adds a BatchEntry for each queued statement. After each temp-table insert it records the column
 * names, and when the batch runs it calls BuildStatement and GetEntries. Operation types 1 to 4
 * are insert, update, delete and upsert, matching the codes AddBatch assigns.
 */
using System;
using System.Data.Common;
using System.Runtime.Versioning;
using EvdeFen.Sql;

namespace Licensing
{
    /**
 * A class to store information about a table referred to in one or more
 * operations
 */
    internal class BatchGroup {
        private SqlTable table;
        /// <summary>
        /// Temp table the queued rows are inserted into; its full name also forms the group key.
        /// </summary>
        private SqlTable batchTable;
        private int opType;
        /// <summary>
        /// Keyed by the upper-cased column name and consulted only to decide whether a column is
        /// already in columns.
        /// </summary>
        private RenameMap<string, string> columnMap = new RenameMap<string, string>();
        /// <summary>
        /// Column names in first-seen order with their original casing; BuildStatement uses this
        /// one order for both column lists.
        /// </summary>
        private ColumnList<string> columns = new ColumnList<string>();
        private int hasValues = 0;
        /// <summary>
        /// Entries in the order AddEntry was called; ExecuteGroups matches position j here to
        /// result info j.
        /// </summary>
        private ColumnList<BatchEntry> ops = new ColumnList<BatchEntry>();

        public BatchGroup(SqlTable table, SqlTable batchTable, int opType) {
            this.table = table;
            this.batchTable = batchTable;
            this.opType = opType;
        }

        public void AddEntry(BatchEntry qObj) {
            ops.Add(qObj);
        }

        /// <summary>
        /// The key is the temp table's full name built with '[' and ']' and upper-cased, so names
        /// differing only in case give the same key. Because the temp name carries the operation
        /// prefix, an insert and an update on the same table get separate groups.
        /// </summary>
        public string GetKey() {
            String s = this.batchTable.GetFullName('[', ']');
            String fullName = s.ToUpper();
            return fullName;
        }

        public SqlTable GetOriginalTable() {
            SqlTable t = table;
            return t;
        }

        public SqlTable GetTempTable() {
            SqlTable bt = this.batchTable;
            return bt;
        }

        public int GetOperationType() {
            int ot = opType;
            return ot;
        }

        /// <summary>
        /// A name whose upper-cased form is already a key of columnMap is skipped, so "Id" after
        /// "ID" adds nothing. Otherwise the upper-cased form and the name go to columnMap.X, and
        /// the name is appended to columns.
        /// </summary>
        public void AddColumnName(String columnName) {
            string lower = columnName.ToUpper();
            bool containsCol = columnMap.ContainsKey(lower);

            if (!containsCol) {
                columnMap.X(lower, columnName);
                columns.Add(columnName);
            }
        }

        public void IncrementExecutions() {
            hasValues++;
        }

        /// <summary>
        /// The same bracket-quoted column list serves the target table and the temp-table SELECT,
        /// so values line up by position. With no recorded columns the list is empty.
        /// </summary>
        public String BuildStatement() {
            CharBuffer cols = new CharBuffer();
            for (int i = 0; i < columns.K(); i++)
            {
                if (cols.b() > 0) {
                    cols.cw(", ");
                }
                cols.cw("[").cw(columns.LN(i)).cw("]");
            }

            String tableSchemaCat = table.GetFullName('[', ']');
            String batchSchemaCat = this.batchTable.GetFullName('[', ']');

            String squery;
            if (opType == 1) {
                CharBuffer buf = new CharBuffer();
                buf.cw("INSERT INTO ").cw(tableSchemaCat).cw(" (").cw(cols.ToString()).cw(") ");
                buf.cw("SELECT ").cw(cols.ToString()).cw(" FROM ").cw(batchSchemaCat);
                squery = buf.ToString();

            } else if (opType == 2) {
                CharBuffer buf = new CharBuffer();
                buf.cw("UPDATE ").cw(tableSchemaCat).cw(" (").cw(cols.ToString()).cw(") ");
                buf.cw("SELECT ").cw(cols.ToString()).cw(" FROM ").cw(batchSchemaCat);
                squery = buf.ToString();
            } else if (opType == 3) {
                CharBuffer buf = new CharBuffer();
                buf.cw("DELETE FROM ").cw(tableSchemaCat).cw(" ");
                buf.cw("WHERE EXISTS SELECT ").cw(cols.ToString()).cw(" FROM ").cw(batchSchemaCat);
                squery = buf.ToString();
            } else if (opType == 4) {
                CharBuffer buf = new CharBuffer();
                buf.cw("UPSERT INTO ").cw(tableSchemaCat).cw(" (").cw(cols.ToString()).cw(") ");
                buf.cw("SELECT ").cw(cols.ToString()).cw(" FROM ").cw(batchSchemaCat);
                squery = buf.ToString();
            } else {
                // Any operation type outside 1 to 4 ends here, with the target table's full name
                // in the message.
                throw new Exception(Localizer.T("Invalid query [{0}].", new object[] { tableSchemaCat }));
            }

            return squery;
        }

        /// <summary>
        /// ExecuteGroups pairs each position of this array with the same position in the result
        /// info, so entry order decides which outcome an entry receives.
        /// </summary>
        public BatchEntry[] GetEntries() {
            BatchEntry[] qObjs = ops.d(typeof(BatchEntry));
            return qObjs;
        }
    }

/**
 * A class to store information about a query being executed
 */
    internal class BatchEntry {
        /// <summary>
        /// Parser of the temp-table insert; several entries can hold the same instance because the
        /// manager caches parsers by SQL text.
        /// </summary>
        private SqlParser psql;
        private QueryParameterCollection param;
        /// <summary>
        /// Stays 0 until ExecuteGroups sets it, after which it is only ever 0 or 1.
        /// </summary>
        private int rows;
        /// <summary>
        /// Null unless the group statement or its per-row result reported an error.
        /// </summary>
        private Exception exception;

        public BatchEntry(SqlParser psql, QueryParameterCollection param) {
            this.psql = psql;
            this.param = param;
            rows = 0;
        }

        public SqlParser GetParser() {
            SqlParser s = psql;
            return s;
        }

        public void SetAffectedRows(int affectedRows) {
            rows = affectedRows;
        }

        public void SetError(Exception e) {
            exception = e;
        }

        public int GetAffectedRows() {
            int r = rows;
            return r;
        }

        public Exception GetError() {
            Exception e = exception;
            return e;
        }

        public QueryParameterCollection GetParameters() {
            QueryParameterCollection p = param;
            return p;
        }
    }
}
