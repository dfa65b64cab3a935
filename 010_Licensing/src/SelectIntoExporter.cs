using System;

using EvdeFen.Sql;

namespace Licensing
{
    internal sealed class SelectIntoExporter : StandardQuery
    {
        /// <summary>
        /// These fields are filled by PrepareQuery and read by BuildResultSet; a non-empty
        /// _selectIntoSchema is what switches on export mode.
        /// </summary>
        private SqlTable _selectIntoTable;
        private String _selectIntoDatabase;
        private String _selectIntoSchema;
        private String _selectIntoTableName;

        protected internal override void PrepareQuery()
        {
            SqlSelectIntoStatement stmt = _stmt.GetSelectInto();
            _selectIntoTable = stmt.GetSelectIntoTable();
            _selectIntoDatabase = stmt.GetSelectIntoDatabase();
            String database = _selectIntoDatabase;
            SqlTable table = _selectIntoTable;
            if (ExpressionUtil.IsNullOrEmpty(database)) database = table.GetCatalog();
            if (ExpressionUtil.IsNullOrEmpty(database)) database = table.GetSchema();
            if (ExpressionUtil.IsNullOrEmpty(database)) database = table.GetName();
            String[] tokens = Tokenize(database);
            if (tokens != null && tokens.Length == 2) {
                _selectIntoSchema = tokens[0];
                _selectIntoTableName = tokens[1];
            }
            if (!ExpressionUtil.IsNullOrEmpty(_selectIntoSchema)) {
                // A null dialect builds the SELECT with the "Sqlite" builder; a Dialect object is
                // used both to build and to parse; any other value is cast to a dialect name
                // string.
                Object dialect = SqlDialectRegistry.ConfigurationStore.GetConfigAsObject(DbOptions.Dialect);
                if (null == dialect) _stmt = SqlParser.Parse(SqlBuilder.CreateBuilder("Sqlite").Build(stmt.GetSelectStatement()));
                else if (dialect is Dialect) _stmt = SqlParser.Parse(SqlBuilder.CreateBuilder((Dialect)dialect).Build(stmt.GetSelectStatement()), (Dialect)dialect);
                else _stmt = SqlParser.Parse(SqlBuilder.CreateBuilder((String)dialect).Build(stmt.GetSelectStatement()));
            }
            base.PrepareQuery();
        }

        protected internal override IResultSet BuildResultSet()
        {
            IResultSet rs = base.BuildResultSet();
            // Without an export target the base result is returned unchanged and still open, so
            // the caller must close it.
            if (ExpressionUtil.IsNullOrEmpty(_selectIntoSchema))
            {
                return rs;
            }
            IDataAccess da = null;
            try
            {
                IDataAccess connecting = GetDataAccess(_selectIntoSchema, _selectIntoTableName);
                connecting.Connect();
                // da is assigned only after Connect succeeds, so the finally block disconnects
                // only an access that actually connected.
                da = connecting;
                ColumnInfo[] metadata = rs.GetMetadata();
                SqlParser createStmt = SqlParser.Parse(ToCreateTable(_selectIntoTable, metadata));
                // The CREATE result is closed at once, because only its side effect is needed.
                da.ExecuteQuery(new SQLQuery(createStmt, QueryType.Update, null, null), null, 0).Close();
                SqlParser insertStmt = SqlParser.Parse(ToInsert(_selectIntoTable, metadata));
                SQLQuery query = new SQLQuery(insertStmt, QueryType.Update, null, null);
                // The INSERT is prepared once and then executed again for every source row with
                // rebound parameters.
                da.PrepareQuery(query);
                QueryParameterCollection queryParameters = CreateParameters(metadata);
                int rowsAffected = 0;
                while (rs.Next())
                {
                    for (int i = 0; i < queryParameters.Size(); i++)
                    {
                        // Parameters are bound by position, so parameter i takes the source value
                        // at index i in metadata order.
                        queryParameters.Get(i).SetValue(rs.GetValue(i));
                    }
                    IResultSet rs2 = da.ExecuteQuery(query, queryParameters, 0);
                    // The returned count is the sum of the per-row counts reported by each INSERT
                    // execution.
                    rowsAffected+=rs2.GetRowsAffected();
                    rs2.Close();
                }
                // The finally block disconnects the export connection and closes the source
                // result set.

                return new RowCountResult(rowsAffected);
            }
            finally
            {
                if (da != null) da.Disconnect();
                // The source result set is closed even when table creation or an insert fails.
                rs.Close();
            }
        }

        private static String ToCreateTable(SqlTable table, ColumnInfo[] metadata)
        {
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetCreateStatement(new SqlCreateTableStatement((Dialect)null));
            builder.SetTable(table);
            SqlCollection<SqlColumnDefinition> definitions = new SqlCollection<SqlColumnDefinition>();
            for (int i = 0; i < metadata.Length; i++)
            {
                ColumnInfo ci = metadata[i];
                SqlColumnDefinition definition = new SqlColumnDefinition();
                // Columns are named by alias, the same names the INSERT and the parameters use, so
                // the created table, the insert and the bindings line up.
                definition.ColumnName = ci.GetColumnAlias();
                // String.Concat turns the numeric size and scale into their string forms.
                definition.ColumnSize = String.Concat(ci.GetColumnSize());
                definition.Scale = String.Concat(ci.GetScale());
                definition.DataType = GetSqlTypeName(ci.GetDataType());
                definition.IsKey = ci.GetIsKey();
                definitions.Add(definition);
            }
            builder.SetCreateColumns(definitions);
            return builder.Build();
        }

        private static String GetSqlTypeName(int dataType)
        {
            // Only the listed type codes map to specific SQL types, and any other code falls back
            // to VARCHAR.
            switch (dataType)
            {
                case 16:
                    return "VARCHAR";
                case 11:
                    return "INT";
                case 12:
                    return "BIGINT";
                case 10:
                    return "SMALLINT";
                case 3:
                    return "BIT";
                case 15:
                    return "FLOAT";
                case 8:
                    return "DOUBLE";
                case 7:
                    return "DECIMAL";
                case 6:
                    return "TIMESTAMP";
                case 5:
                    return "DATE";
                case 17:
                    return "TIME";
                case 1:
                    return "BINARY";
                default:
                    return "VARCHAR";
            }
        }

        private static String ToInsert(SqlTable table, ColumnInfo[] metadata)
        {
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            builder.SetStatement(new SqlInsertStatement((Dialect)null));
            builder.SetTable(table);
            SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
            for (int i = 0; i < metadata.Length; i++)
            {
                ColumnInfo ci = metadata[i];
                // Each column gets a "?" placeholder value, and the same collection is passed as
                // both the column list and the value list.
                columns.Add(new SqlGeneralColumn(ci.GetColumnAlias(), new SqlValueExpression("?")));
            }
            builder.SetColumns(columns);
            builder.SetValues(columns);
            return builder.Build();
        }

        private static QueryParameterCollection CreateParameters(ColumnInfo[] metadata)
        {
            QueryParameterCollection parameters = new QueryParameterCollection();
            for (int i = 0; i < metadata.Length; i++)
            {
                ColumnInfo ci = metadata[i];
                // Each parameter starts with a null value and is bound per row in BuildResultSet.
                parameters.Add(new QueryParameter(ci.GetColumnAlias(), ci.GetDataType(), null));
            }
            return parameters;
        }

        private static IDataAccess GetDataAccess(String schema, String tableName)
        {
            // The "_connection" property holds the whole text after "://", and each name/value
            // pair parsed from it is added as a property. Parsing stops at the end or at the first
            // exception, keeping the pairs already read.
            HiveConnection connProps = new NativeConnection("Data Export Provider");
            connProps.SetConnectionProperty("_connection", tableName);
            ConnectionStringParser dbUrlsObj = new ConnectionStringParser(tableName);
            while(true)
            {
                try
                {
                    ConnectionStringPair dbUrlProps = dbUrlsObj.Next();
                    if (dbUrlProps == null) break;
                    connProps.SetConnectionProperty(dbUrlProps.Name, dbUrlProps.Value);
                }
                catch(Exception) {
                    break;
                }
            }
            // The scheme comparison ignores case, so "CSV" is accepted; any other scheme throws
            // before a data access is created.
            if (StringUtil2.EqualsIgnoreCase(schema, "csv"))
            {
                return new CsvLoggingDataAccess(connProps, null);
            }
            else
            {
                throw new LogException("", Localizer.Translate("Invalid database URL: '{0}'", schema));
            }
        }

        private static String[] Tokenize(String tableName)
        {
            String[] dbConnStrings = null;
            if (tableName != null)
            {
                String lowerCaseDatabase = tableName.ToLower();
                int startIndexOfConnectionString = lowerCaseDatabase.IndexOf("://");
                if (startIndexOfConnectionString > -1)
                {
                    dbConnStrings = new String[] { StringUtil2.Substring(tableName, 0, startIndexOfConnectionString),
                    StringUtil2.Substring(tableName, startIndexOfConnectionString + "://".Length, tableName.Length)};
                }
            }
            return dbConnStrings;
        }
    }
}
