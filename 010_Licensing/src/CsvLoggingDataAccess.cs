/*
 * Records table creation and insert statements as delimited text appended to a file, while
 * transaction, catalog and procedure calls go to an optional next data-access layer. Connect must
 * run first: it resolves the file path and delimiter and opens the writer, and nothing is written
 * without a writer. A CREATE TABLE writes its column names. An INSERT writes its parameter values
 * only when PrepareQuery stored the query because there was no next layer. All writer access is
 * serialized on one lock shared by every instance.
 */
namespace Licensing
{
    using System.IO;
    using System.Text;
    using EvdeFen.Sql;

    internal class CsvLoggingDataAccess : IDataAccess
    {
        /// <summary>
        /// Static, so one lock serializes file access for all instances even though each has its
        /// own writer.
        /// </summary>
        private static object SyncRoot = new object();

        private HiveConnection connection;

        /// <summary>
        /// May be null; every delegating method then returns a fixed default instead.
        /// </summary>
        private IDataAccess next;

        /// <summary>
        /// Set only by PrepareQuery when next is null. Once set, it replaces the query argument of
        /// every later ExecuteQuery.
        /// </summary>
        private SQLQuery preparedQuery;

        private string delimiter;

        private ColumnMap<string, InMemoryTable> tables = new ColumnMap<string, InMemoryTable>();

        private TextWriter writer = null;

        /// <summary>
        /// The direct cast throws InvalidCastException when the connection is not a HiveConnection.
        /// </summary>
        public CsvLoggingDataAccess(IDataConnection connection, IDataAccess parent)
        {
            this.connection = (HiveConnection) connection;
            this.next = parent;
        }

        public DbOption GetDbOption()
        {
            EvdeFen.Sql.DbOption option = this.connection.GetDbOptions();
            return option;
        }

        /// <summary>
        /// Reports true when there is no next layer.
        /// </summary>
        public bool GetAutoCommit()
        {
            bool bo;
            bool current = this.next != null;

            if (current)
            {
                bo = this.next.GetAutoCommit();
            }
            else
            {
                bo = true;
            }

            return bo;
        }

        public void SetAutoCommit(bool autoCommit)
        {
            bool current = this.next != null;

            if (current)
            {
                this.next.SetAutoCommit(autoCommit);
            }
        }

        public void BeginTransaction()
        {
            bool current = this.next != null;

            if (current)
            {
                this.next.BeginTransaction();
            }
        }

        public void CommitTransaction()
        {
            bool current = this.next != null;

            if (current)
            {
                this.next.CommitTransaction();
            }
        }

        public void RollbackTransaction()
        {
            bool current = this.next != null;

            if (current)
            {
                this.next.RollbackTransaction();
            }
        }

        /// <summary>
        /// Returns 0 when there is no next layer.
        /// </summary>
        public int GetIsolationLevel()
        {
            int iL;
            bool current = this.next != null;

            if (current)
            {
                iL = this.next.GetIsolationLevel();
            }
            else
            {
                iL = 0;
            }

            return iL;
        }

        public void SetIsolationLevel(int level)
        {
            bool current = this.next != null;

            if (current)
            {
                this.next.SetIsolationLevel(level);
            }
        }

        public void Reset()
        {
        }

        public string[] GetCatalogs()
        {
            string[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetCatalogs();
            }
            else
            {
                result = new string[0];
            }

            return result;
        }

        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
        {
            EvdeFen.Sql.SchemaInfo[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetSchemas(catalog);
            }
            else
            {
                result = new EvdeFen.Sql.SchemaInfo[0];
            }

            return result;
        }

        public EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schemaPattern, string tablePattern)
        {
            EvdeFen.Sql.TableInfo[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetTables(catalog, schemaPattern, tablePattern);
            }
            else
            {
                result = new EvdeFen.Sql.TableInfo[0];
            }

            return result;
        }

        public EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schemaPattern, string tablePattern)
        {
            EvdeFen.Sql.TableInfo[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetViews(catalog, schemaPattern, tablePattern);
            }
            else
            {
                result = new EvdeFen.Sql.TableInfo[0];
            }

            return result;
        }

        /// <summary>
        /// Always empty, even when a next layer exists; GetIndexes behaves the same way.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schemaPattern, string tablePattern)
        {
            EvdeFen.Sql.ColumnInfo[] result = new EvdeFen.Sql.ColumnInfo[0];
            return result;
        }

        public EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string table)
        {
            EvdeFen.Sql.IndexInfo[] result = new EvdeFen.Sql.IndexInfo[0];
            return result;
        }

        public EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schemaPattern, string procPattern)
        {
            EvdeFen.Sql.SpInfo[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetProcedures(catalog, schemaPattern, procPattern);
            }
            else
            {
                result = new EvdeFen.Sql.SpInfo[0];
            }

            return result;
        }

        public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schemaPattern, string procPattern)
        {
            EvdeFen.Sql.SpParameterInfo[] result;
            bool current = this.next != null;

            if (current)
            {
                result = this.next.GetProcedureParameters(catalog, schemaPattern, procPattern);
            }
            else
            {
                result = new EvdeFen.Sql.SpParameterInfo[0];
            }

            return result;
        }

        /// <summary>
        /// With a next layer the call is delegated and preparedQuery stays unset, so ExecuteQuery
        /// writes no insert rows. Without one, the query is remembered and null is returned.
        /// </summary>
        public EvdeFen.Sql.IResultSet PrepareQuery(EvdeFen.Sql.SQLQuery query)
        {
            EvdeFen.Sql.IResultSet rs;
            bool current = this.next != null;

            if (current)
            {
                rs = this.next.PrepareQuery(query);
            }
            else
            {
                this.preparedQuery = query;
                rs = null;
            }

            return rs;
        }

        /// <summary>
        /// Never delegates and always reports one affected row. Example: after PrepareQuery(q) with
        /// no next layer, ExecuteQuery(other, values, 30) parses q, not other, and writes values if
        /// q is an insert.
        /// </summary>
        public EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection values, int timeoutSeconds)
        {
            EvdeFen.Sql.SqlParser parser = this.preparedQuery == null ? query.GetQuery() : this.preparedQuery.GetQuery();
            EvdeFen.Sql.IResultSet rs;
            bool current = parser.GetCreateTable() != null;

            if (current)
            {
                this.WriteHeader(parser.GetCreateTable());
            }
            else
            {
                current = parser.GetInsert() != null;

                if (current)
                {
                    current = this.preparedQuery != null;

                    if (current)
                    {
                        this.WriteRow(values);
                    }
                }
            }

            rs = new RowCountResult(1);
            return rs;
        }

        public void TestConnection()
        {
        }

        /// <summary>
        /// Takes the path from "filename", or from "_connection" when qV holds for the filename
        /// value. Before opening, a FileInfoProvider is built for the path under the shared lock,
        /// and Y() is called on it when a() holds.
        /// </summary>
        public void Connect()
        {
            string connString = this.connection.GetConnectionProperty("filename");
            bool current = !global::StringUtil2.qV(connString);

            if (!current)
            {
                connString = this.connection.GetConnectionProperty("_connection");
            }

            lock (CsvLoggingDataAccess.SyncRoot)
            {
                FileInfoProvider settings = new FileInfoProvider(connString);

                current = !settings.a();

                if (!current)
                {
                    settings.Y();
                }
            }

            // Opens the writer before the delimiter is resolved; if Connect runs twice, the first
            // writer is kept.
            this.OpenWriter(connString);
            // The names tab, semicolon and comma become their characters; comma is used when qV
            // holds for the property. A value that StringHelper.e matches to none of the three
            // names is used as given.
            string delimiterFromConnectionProperties = this.connection.GetConnectionProperty("delimiter");
            current = !global::StringUtil2.qV(delimiterFromConnectionProperties);

            if (!current)
            {
                delimiterFromConnectionProperties = ",";
            }

            current = !StringHelper.e(delimiterFromConnectionProperties, "tab");

            if (!current)
            {
                delimiterFromConnectionProperties = "\t";
            }

            current = !StringHelper.e(delimiterFromConnectionProperties, "semicolon");

            if (!current)
            {
                delimiterFromConnectionProperties = ";";
            }

            current = !StringHelper.e(delimiterFromConnectionProperties, "comma");

            if (!current)
            {
                delimiterFromConnectionProperties = ",";
            }

            this.delimiter = delimiterFromConnectionProperties;
        }

        public void Disconnect()
        {
            this.CloseWriter();
        }

        public EvdeFen.Sql.IDataAccess GetNext()
        {
            EvdeFen.Sql.IDataAccess d = this.next;
            return d;
        }

        /// <summary>
        /// Collects the column names in declaration order as one row and formats it with ja, using
        /// the delimiter chosen in Connect.
        /// </summary>
        private void WriteHeader(EvdeFen.Sql.SqlCreateTableStatement parser)
        {
            EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumnDefinition> columnDefinitions = parser.GetColumnDefinitions();
            ValueList columnNameCollection = new ValueList();

            for (int i = 0; i < columnDefinitions.Size(); i++)
            {
                EvdeFen.Sql.SqlColumnDefinition col = columnDefinitions.Get(i);
                columnNameCollection.Add(col.ColumnName);
            }

            ValueList newData = new ValueList();
            newData.Add(columnNameCollection);
            string str = global::StringUtil2.ja(newData, this.delimiter, false);
            this.WriteText(str, false);
        }

        /// <summary>
        /// Writes GetOriginalValue of each parameter, in parameter order, as one row.
        /// </summary>
        private int WriteRow(EvdeFen.Sql.QueryParameterCollection values)
        {
            ValueList paramCollection = new ValueList();

            for (int i = 0; i < values.Size(); i++)
            {
                paramCollection.Add(values.Get(i).GetOriginalValue());
            }

            ValueList newData = new ValueList();
            newData.Add(paramCollection);
            string str = global::StringUtil2.ja(newData, this.delimiter, false);
            this.WriteText(str, false);
            int flag = 1;
            return flag;
        }

        /// <summary>
        /// Appends to an existing file rather than truncating it, in UTF-8, and does nothing if a
        /// writer is already open.
        /// </summary>
        private void OpenWriter(string connString)
        {
            lock (CsvLoggingDataAccess.SyncRoot)
            {
                bool current = this.writer != null;

                if (!current)
                {
                    this.writer = new StreamWriter(connString, true, Encoding.UTF8);
                }
            }
        }

        /// <summary>
        /// Drops the text when no writer is open or the text is null. A true flag forces a flush,
        /// but both callers pass false, so lines reach the file through StreamWriter buffering or
        /// when Disconnect closes it.
        /// </summary>
        private void WriteText(string notation, bool waitTime)
        {
            lock (CsvLoggingDataAccess.SyncRoot)
            {
                bool current = !(this.writer == null || notation == null);

                if (current)
                {
                    this.writer.Write(notation);
                    current = !waitTime;

                    if (!current)
                    {
                        this.writer.Flush();
                    }
                }
            }
        }

        /// <summary>
        /// Resets writer to null so later writes are dropped and a new Connect can reopen the file.
        /// </summary>
        private void CloseWriter()
        {
            lock (CsvLoggingDataAccess.SyncRoot)
            {
                bool current = this.writer != null;

                if (current)
                {
                    this.writer.Close();
                }

                this.writer = null;
            }
        }
    }
}
