/*
 * Reads catalog metadata from a HiveServer2-style Thrift service, runs statements on it, and turns
 * batched or single inserts into one generated INSERT. Connect fills a ConnectionSettings from the
 * connection's properties and can first rewrite those properties from a ZooKeeper node. It then
 * opens a transport and session on a shared ConnectionState2 and may reconnect once with a
 * protocol picked from the server version. Most later calls take a lock on that state and send
 * Thrift requests through its client, so every call that reads it must come after Connect. Results
 * are either read in full at once or handed to a result set that pages through an open operation
 * handle.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using EvdeFen.Sql;

namespace Licensing {
	/**
	 * Class to access Apache Hive data.
	 */
	internal class HiveDataAccess : IDataAccess, IBatchOperationMgr {
		/// <summary>
		/// Session state shared by every query method; it stays null until Connect runs, and also
		/// serves as the lock that keeps Thrift calls from different threads in order.
		/// </summary>
		private ConnectionState2 context;
		/// <summary>
		/// Pending INSERT entries, created on first use; Build reads the target table from the
		/// first entry only, so every entry is expected to insert into that table.
		/// </summary>
		private ColumnList<BatchEntry> batchInfo;
		/// <summary>
		/// One error for the whole batch: because ExecuteBatch sends every entry as a single
		/// statement, a failure applies to all of them at once.
		/// </summary>
		private Exception batchUpdateException;
		private HiveConnection m_conn;
		/// <summary>
		/// Settings read from the connection properties; they are filled again by
		/// unpackConnectionInfo on every Connect or TestConnection and after a ZooKeeper rewrite.
		/// </summary>
		private ConnectionSettings info;

		/**
		 * Creates Data Access object.
		 * @param conn Singleton connection.
		 */
		public HiveDataAccess(IDataConnection conn) {
			// The cast throws InvalidCastException if the caller passes another IDataConnection
			// type.
			this.m_conn = (HiveConnection)conn;
			this.info = new ConnectionSettings();
		}

		public DbOption GetDbOption() { return null; }

		/**
		 * Gets the current commit mode.
		 */
		public bool GetAutoCommit() { return false; }

		/**
		 * Sets the mode of commit.
		 */
		public void SetAutoCommit(bool commit) {}

		/**
		 * Begins a transaction for data operation.
		 */
		public void BeginTransaction() {}

		/**
		 * Commits the current transaction.
		 */
		public void CommitTransaction() {}

		/**
		 * Rolls back the current transaction.
		 */
		public void RollbackTransaction() {}

		/**
		 * Gets the current data isolation level.
		 */
		public int GetIsolationLevel() { return 0; }

		/**
		 * Sets the data isolation level.
		 */
		public void SetIsolationLevel(int level) {}

		public void Reset() {}

		/**
		 * Gets the list of catalogs(databases).
		 *
		 * @return List of catalog(database) names
		 */
		public string[] GetCatalogs() {
			// Only the one catalog name reported by the connection is listed; the server is not
			// asked for catalogs.
			string[] schemalist = { m_conn.GetCatalogName() };
			return schemalist;
		}

		/**
		 * Gets a list of schemas.
		 * @param catalog Catalog name
		 * @return List of schemas
		 */
		public SchemaInfo[] GetSchemas(string catalog) {
			ColumnList<SchemaInfo> al = new ColumnList<SchemaInfo>();
			// A configured database narrows the list to that single schema, and no request is
			// sent.
			if (!ExpressionUtil.IsNullOrEmpty(info.Database)) {
				al.Add(new SchemaInfo(m_conn.GetCatalogName(), info.Database, null));
				return al.ToArray();
			}

			// When the UseShowDatabasesQuery property is set, schemas come from the SHOW DATABASES
			// statement instead of the Thrift GetSchemas request.
			if ("ApacheHive".ToLower().StartsWith("spark") || m_conn.GetBooleanProperty("UseShowDatabasesQuery", false)) {
				return ListDatabases(catalog);
			}

			logDebug(context.ConnectionName, context.LogFile, 2, "Executing Query: GetSchemasReq");
			IResultSet rs = null;

			// The whole request, metadata and fetch sequence runs under the context lock so that
			// another thread cannot send Thrift calls on the same session in between.
			lock (context) {
				TSessionHandle session = context.SessionHandle;
				try {
					TGetSchemasReq req = new TGetSchemasReq(session);
					if (!ExpressionUtil.IsNullOrEmpty(catalog))
					{
						req.SetCatalogName(catalog);
					}

					TGetSchemasResp resp = context.Client.GetSchemas(req);
					ThrowIfError(resp.GetStatus());

					TGetResultSetMetadataResp metaResp = context.Client.GetResultSetMetadata(new TGetResultSetMetadataReq(resp.GetOperationHandle()));
					ThrowIfError(resp.GetStatus());
					// Asks for up to 2147483647 rows (int.MaxValue as a long) in one fetch, so the
					// whole schema list is read in one reply.
					TFetchResultsResp results = context.Client.FetchResults(
						new TFetchResultsReq(resp.GetOperationHandle(), FetchOrientation.FETCH_NEXT,
								2147483647L));
					ThrowIfError(resp.GetStatus());
					// Protocol versions 5 and above use the columnar result reader; lower ones use
					// the row-based ColumnValueGetter.
					if (context.ProtocolVersion >= 5) {
						rs = new ColumnarResultSet(metaResp.GetSchema(), results.GetResults(), null);
					} else {
						rs = new ColumnValueGetter(metaResp.GetSchema(), results.GetResults(), null);
					}

					while (rs.Next()) {
						// In this reply column 1 holds the catalog and column 0 the schema; an
						// empty catalog falls back to the connection's catalog name.
						string tcat = (string)rs.GetValue(1, 16);
						if (ExpressionUtil.IsNullOrEmpty(tcat))
						{
							tcat = m_conn.GetCatalogName();
						}

						al.Add(new SchemaInfo(tcat, (string)rs.GetValue(0, 16), null)); // tableschemename
					}

					logDebug(context.ConnectionName, context.LogFile, 2, "Executed Query: GetSchemasReq");
				} finally {
					if (rs != null)
						rs.Close();
				}
			}
			return al.ToArray();
		}

		/**
		 * Gets a list of schemas using the SHOW DATABASES query.
		 * @param catalog Catalog name
		 * @return List of schemas
		 */
		public SchemaInfo[] ListDatabases(string catalog) {
			// Throws when Connect has not created the context or its transport; the session handle
			// itself is not checked.
			CheckSession(context);

			ColumnList<SchemaInfo> al = new ColumnList<SchemaInfo>();
			IResultSet rs = _executeSql(context, "SHOW DATABASES");

			try {
				while (rs.Next()) {
					// Column 0 of each SHOW DATABASES row becomes the schema name, and every entry
					// gets the connection's catalog name.
					string tcat = (string)rs.GetValue(0, 16);
					al.Add(new SchemaInfo(m_conn.GetCatalogName(), tcat, null));
				}
			} finally {
				if (rs != null)
					rs.Close();
			}

			return al.ToArray();
		}

		/**
		 * Gets a list of tables.
		 * @param catalog Catalog name
		 * @param schema Schema name
		 * @param like Filter expressions
		 * @return List of tables
		 */
		public TableInfo[] GetTables(string catalog, string schema, string like) {
			// When the UseShowTablesQuery property is set, tables are listed with SHOW TABLES
			// statements; otherwise a GetTables request filtered to type TABLE is sent. The like
			// filter is not passed on in either case.
			if ("ApacheHive".ToLower().StartsWith("spark") || m_conn.GetBooleanProperty("UseShowTablesQuery", false)) {
				return showTables(catalog, schema);
			} else {
				return showTables(catalog, schema, "TABLE");
			}
		}

		/**
		 * Gets a list of views.
		 * @param catalog Catalog name
		 * @param schema Schema name
		 * @param like Filter expressions
		 * @return List of views
		 */
		public TableInfo[] GetViews(string catalog, string schema, string like) {
			// Views are always listed with the GetTables request, filtered to type VIEW.
			return showTables(catalog, schema, "VIEW");
		}

		/**
		 * Gets a list of tables or views using the GetTables request.
		 *
		 * @param catalog Catalog name
		 * @param schema  Schema name
		 * @param type    Table type (TABLE, VIEW)
		 * @return List of tables or views.
		 */
		private TableInfo[] showTables(string catalog, string schema, string type) {
			// Sends one Thrift GetTables request limited to a single table type and reads all
			// matching rows at once.
			logDebug(context.ConnectionName, context.LogFile, 2, "Executing Query: GetTablesReq [" + type.ToUpper() + "]");

			IResultSet rs = null;
			ColumnList<TableInfo> al = new ColumnList<TableInfo>();

			lock (context) {
				TSessionHandle session = context.SessionHandle;
				try {
					try {
						TGetTablesReq req = new TGetTablesReq(session);
						if (!ExpressionUtil.IsNullOrEmpty(catalog))
						{
							req.SetCatalogName(catalog);
						}
						if (!ExpressionUtil.IsNullOrEmpty(schema))
						{
							req.SetSchemaName(schema);
						}
						// The request may come without a type list, so one is created before the
						// upper-cased type is added, for example "view" becomes "VIEW".
						if (req.GetTableTypes() == null)
						{
							req.SetTableTypes(new List<string>());
						}
						req.GetTableTypes().Add(type.ToUpper());

						TGetTablesResp resp = context.Client.GetTables(req);
						ThrowIfError(resp.GetStatus());

						TGetResultSetMetadataResp metaResp = context.Client.GetResultSetMetadata(new TGetResultSetMetadataReq(resp.GetOperationHandle()));
						ThrowIfError(resp.GetStatus());
						TFetchResultsResp results = context.Client.FetchResults(
							new TFetchResultsReq(resp.GetOperationHandle(), FetchOrientation.FETCH_NEXT,
									2147483647L));
						ThrowIfError(resp.GetStatus());
						if (context.ProtocolVersion >= 5) {
							rs = new ColumnarResultSet(metaResp.GetSchema(), results.GetResults(), null);
						} else {
							rs = new ColumnValueGetter(metaResp.GetSchema(), results.GetResults(), null);
						}

						while (rs.Next()) {
							// Columns 0 to 3 of each row are catalog, schema, table name and type;
							// an empty catalog is replaced by the connection's catalog name.
							string tcat = (string)rs.GetValue(0, 16);
							if (ExpressionUtil.IsNullOrEmpty(tcat))
							{
								tcat = m_conn.GetCatalogName();
							}
							al.Add(new TableInfo(tcat, /* table catalog name */
								(string)rs.GetValue(1, 16), /* table schemaname */
								(string)rs.GetValue(2, 16), /* table name */
								(string)rs.GetValue(3, 16), /* table type */
								null, null, false,
								null));
						}

						logDebug(context.ConnectionName, context.LogFile, 2, "Executed Query: GetTablesReq [" + type.ToUpper() + "]");
					} catch (Exception ex) {
						if ("ApacheHive".ToLower().StartsWith("spark")) {
							logDebug(context.ConnectionName, context.LogFile, 0, "Error [GetTablesReq]: " + ex.Message);
						} else {
							// Errors from the request are rethrown unchanged, and the finally
							// block still closes any result set that was opened.
							throw;
						}
					}
				} finally {
					if (rs != null)
						rs.Close();
				}
			}
			return al.ToArray();
		}

		/**
		 * Gets a list of tables using the SHOW TABLES query.
		 * @param catalog Catalog name
		 * @param schema Schema name
		 * @return List of tables
		 */
		private TableInfo[] showTables(string catalog, string schema) {
			// Builds the list from SHOW TABLES statements; every table is reported as type TABLE.
			CheckSession(context);

			if (!ExpressionUtil.IsNullOrEmpty(info.Database)) {
				// A configured database replaces any schema the caller passed, so only that
				// database is listed.
				schema = info.Database;
			}

			ColumnList<TableInfo> al = new ColumnList<TableInfo>();

			if (ExpressionUtil.IsNullOrEmpty(schema)) {
				// With no schema given, every schema from GetSchemas is queried in turn with its
				// own SHOW TABLES IN statement.
				SchemaInfo[] schemas = GetSchemas(catalog);
				for (int i = 0; i < schemas.Length; i++) {
					CharBuffer qry = new CharBuffer();
					schema = schemas[i].GetSchemaName();

					if (!(ExpressionUtil.IsNullOrEmpty(info.Database) ||
							ExpressionUtil.EqualsIgnoreCase(schema, info.Database))) {
						continue;
					}

					qry.Append("SHOW TABLES").Append(" IN ").Append(QuoteIdentifier(schema));
					IResultSet rs = _executeSql(context, qry.ToString());
					try {
						// The table name is taken from the column named tablename, matched without
						// regard to case; if the reply has no such column, column 0 is used.
						int nameIndex = 0;
						ColumnInfo[] metaData = rs.GetMetadata();
						for (int j = 0; j < metaData.Length; j++) {
							if (ExpressionUtil.EqualsIgnoreCase("tablename", metaData[j].GetColumnName())) {
								nameIndex = j;
								break;
							}
						}

						while (rs.Next()) {
							string name = (string)rs.GetValue(nameIndex, 16);
							// Each row takes the catalog of the schema it was found in, not the
							// caller's catalog argument.
							TableInfo ti = new TableInfo(schemas[i].GetCatalogName(), schema, name, "TABLE", null, null, false, null);

							al.Add(ti);
						}
					} finally {
						if (rs != null)
							rs.Close();
					}
				}
			} else {
				CharBuffer qry = new CharBuffer();
				// Example: schema sales becomes the statement SHOW TABLES IN `sales`.
				qry.Append("SHOW TABLES").Append(" IN ").Append(QuoteIdentifier(schema));
				IResultSet rs = _executeSql(context, qry.ToString());
				try {
					int nameIndex = 0;
					ColumnInfo[] metaData = rs.GetMetadata();
					for (int j = 0; j < metaData.Length; j++) {
						if (ExpressionUtil.EqualsIgnoreCase("tablename", metaData[j].GetColumnName())) {
							nameIndex = j;
							break;
						}
					}

					while (rs.Next()) {
						string name = (string)rs.GetValue(nameIndex, 16);
						// In this branch the caller's catalog argument is used as is, even when it
						// is null.
						TableInfo ti = new TableInfo(catalog, schema, name, "TABLE", null, null, false, null);

						al.Add(ti);
					}
				} finally {
					if (rs != null)
						rs.Close();
				}
			}

			return al.ToArray();
		}

		/**
		 * Gets a list of columns.
		 * @param catalog Catalog name
		 * @param schema Schema name
		 * @param table Table name
		 * @return List of columns
		 */
		public ColumnInfo[] GetColumns(string catalog, string schema, string table) {
			// Column details come from a DESC statement that ColumnDescriber runs, and the base
			// ColumnBuilder assembles them through GetColumns2.
			SqlTable tableInfo = new SqlTable(catalog, schema, table);
			ColumnDescriber mgr = new ColumnDescriber(context);
			return mgr.GetColumns2(tableInfo);
		}

		/**
		 * Gets a list of index in a table.
		 */
		public IndexInfo[] GetIndexes(string catalog, string schema, string table) {
			// Index listing always throws UnsupportedException.
			throw new UnsupportedException("Get_indexes is not supported.");
		}

		/**
		 * Gets a list of stored procedure.
		 */
		public SpInfo[] GetProcedures(string catalog, string schema, string proc) {
			// Procedures are reported as an empty list, never as null.
			SpInfo[] procInfo = new SpInfo[0];
			return procInfo;
		}

		/**
		 * Gets a list of stored procedure parameter.
		 */
		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string proc) {
			SpParameterInfo[] spInfo = new SpParameterInfo[0];
			return spInfo;
		}

		public IResultSet PrepareQuery(SQLQuery sqlObject) {
			IResultSet rs = null;
			return rs;
		}

		/**
		 * Requests the execution of a query statement.
		 * @param sqlObject SQL object.
		 * @param values Parameter values.
		 * @param timeout Time-out in seconds.
		 * @return Result information.
		 */
		public IResultSet ExecuteQuery(SQLQuery sqlObject, QueryParameterCollection values, int timeout) {
			// Picks a handler from the parsed statement kind: SELECT is rewritten and paged,
			// INSERT goes through the batch builder, UPDATE and DELETE run their original text and
			// wait for completion, and anything else runs synchronously as written.
			SqlParser query = sqlObject.GetQuery();

			if (query.GetStatement() != null) {
				if (query.GetSelect() != null) {
					return retrieve(context, info, query, values);
				} else if (query.GetInsert() != null) {
					return insert(context, m_conn, query, values);
				} else if (query.GetUpdate() != null) {
					return update(context, m_conn, query, values);
				} else if (query.GetDelete() != null) {
					return delete(context, m_conn, query, values);
				} else {
					return _executeSql(context, sqlObject.GetQuery().GetOriginal());
				}
			} else { /* -- special statement -- */
				// Statements the parser could not break into a structure are sent as their
				// original text.
				return _executeSql(context, sqlObject.GetQuery().GetOriginal());
			}
		}

		/**
		 * Test connection
		 */
		public void TestConnection() {
			// Connects and disconnects on a separate, throwaway state, so the shared context and
			// any open session stay as they are.
			unpackConnectionInfo();
			ConnectionState2 test_var = new ConnectionState2(info.UserConnectionName, info.LogFilePath);
			lock (test_var) {
				if (test_var.SessionHandle != null) {
					try {
						_disconnect(test_var);
					} catch (Exception) {
						// Ignore
					}
				}
				// This will throw an exception for us if the remote connection fails.
				_connect(test_var, info);
				// Reached only when _connect did not throw, so the test session is always closed
				// again.
				_disconnect(test_var);
			}
		}

		/**
		 * Connect to the server
		 */
		public void Connect() {
			unpackConnectionInfo();
			// Each Connect replaces the shared context with a new state that has no transport, so
			// a fresh transport is created.
			context = new ConnectionState2(info.UserConnectionName, info.LogFilePath);

			if (m_conn.GetBooleanProperty("UseZooKeeperDiscovery", false)) {
				string zooKeeperNamespace = m_conn.GetConnectionProperty("ZooKeeperNamespace");
				// The ensemble is host:port followed by the failover hosts; for example host h1,
				// port 2181 and FailoverHosts "h2:2181" give "h1:2181,h2:2181".
				string zooKeeperEnsemble = string.Concat(new object[] { info.Host, ":", info.Port, ",", m_conn.GetConnectionProperty("FailoverHosts") });
				// Timeout is a number of seconds, default 30, turned into milliseconds here, so
				// the default is 30000.
				int logonTimeout = m_conn.GetIntegerProperty("Timeout", 30) * 1000;
				string connectionString = applyZooKeeperDiscovery(zooKeeperEnsemble, zooKeeperNamespace, logonTimeout);
				// Writes the discovered values into the connection properties and fills the
				// settings again, so the connect below uses the discovered server.
				applyConnectionString(connectionString);
			}

			try {
				_connect(context, info);
				lock (context) {
					// If _dataModel picked a new protocol offset, the session is closed and opened
					// again on the same transport so the server uses that protocol.
					if (_dataModel(context, info)) {
						_disconnect(context);
						_connect(context, info);
					}
				}

				if (!ExpressionUtil.IsNullOrEmpty(m_conn.GetConnectionProperty("ServerConfigurations"))) {
					// Each comma-separated entry runs as its own SET statement; for example
					// "a=1,b=2" runs "set a=1" and then "set b=2".
					string[] conf = ExpressionUtil.Split(m_conn.GetConnectionProperty("ServerConfigurations"), ",");
					foreach (string str in conf) {
						_executeSql(context, "set " + str);
					}
				}

				if (!ExpressionUtil.IsNullOrEmpty(info.Database)) {
					// Makes the configured database the session's default, with the name quoted in
					// backticks.
					_executeSql(context, "use " + QuoteIdentifier(info.Database));
				}

			} catch (LogException e) {
				// Connection failures are logged at level 1 on the connection before they are
				// passed on to the caller.
				m_conn.LogMessage(e.Message, 1);
				throw;
			}
		}

		/**
		 * Disconnect from the server
		 */
		public void Disconnect() {
			// Closes the session first and then the transport; a failure in either is logged and
			// rethrown, and the context is left in place.
			if (context != null) {
				try {
					_disconnect(context);
					context.Transport.Close();
				} catch (Exception ex) {
					m_conn.LogMessage("Connection [" + info.UserConnectionName + "] disconnect failed. Message [" + ExpressionUtil.GetMessage(ex) + "]", 1);
					throw;
				}
			}
		}

		/// <summary>
		/// No other access object follows this one.
		/// </summary>
		public IDataAccess GetNext() {
			return null;
		}

		/**
		 * Add a SQL statement to be executed in a batch.
		 *
		 * @param query Query model
		 */
		public void AddBatch(SqlParser query) {
			// Only INSERT statements are batched; other statement kinds are dropped silently.
			if (query.GetStatementType() != StatementType.INSERT) {
				return;
			}

			if (batchInfo == null) {
				batchInfo = new ColumnList<BatchEntry>();
			}

			// This overload stores the entry without parameter values and does not compare it with
			// entries already in the batch.
			batchInfo.Add(new BatchEntry(query, null));
		}

		/**
		 * Add a SQL statement to be executed in a batch.
		 *
		 * @param query Query model
		 * @param values Query parameter values
		 */
		public void AddBatch(SqlParser query, QueryParameterCollection values) {
			if (query.GetStatementType() != StatementType.INSERT) {
				return;
			}

			if (batchInfo == null) {
				batchInfo = new ColumnList<BatchEntry>();
			}

			/* For consistency, allows only the same query in a batch */
			if (batchInfo.Count() > 0 &&
				!batchInfo.Get(batchInfo.Count() - 1).Query.Equals(query)) {
				// A different query starts a new batch, so rows built earlier for another
				// statement and their error are discarded.
				batchInfo.Clear();
				batchUpdateException = null;
			}

			batchInfo.Add(new BatchEntry(query, values));
		}

		/**
		 * Clear BatchList.
		 */
		public void ClearBatch() {
			if (batchInfo != null) {
				batchInfo.Clear();
			}
			batchUpdateException = null;
		}

		/**
		 * Executes the batched inserts as a single query.
		 *
		 * @return 1 for each row when the insert succeeded, 0 otherwise
		 */
		public int[] ExecuteBatch() {
			// An empty batch returns a one-element array holding 0 and sends nothing to the
			// server.
			if (batchInfo == null || batchInfo.Count() == 0) {
				return new int[1];
			}

			bool failFlag = false;
			CharBuffer providerQuery = null;

			// Every pending entry is folded into one INSERT, so the server runs all the rows as a
			// single statement.
			providerQuery = Build();

			try {
				_executeSql(context, providerQuery.ToString());
			} catch (Exception e) {
				// Any failure is stored instead of thrown, so callers find it through
				// GetBatchError.
				failFlag = true;
				batchUpdateException = e;
			}
			int[] result = new int[batchInfo.Count()];
			for (int i = 0; i < result.Length; i++) {
				// One result per entry: all 1 on success, all 0 on failure; for example 3 entries
				// give {1,1,1} or {0,0,0}.
				result[i] = failFlag ? 0 : 1;
			}

			return result;
		}

		/**
		 * @param i index of batched queries
		 * @return update count for the batched command
		 */
		public int GetBatchAffectedRows(int i) {
			// The index is ignored: every entry reports 1 unless the last batch failed, in which
			// case every entry reports 0.
			return (batchUpdateException != null) ? 0 : 1;
		}

		/**
		 * @param i index of batched queries
		 * @return Exception from the batch that failed
		 */
		public Exception GetBatchError(int i) {
			// The same stored exception is returned for every index, or null when the last run
			// succeeded.
			return batchUpdateException;
		}

		/**
		 * @return count of batched commands
		 */
		public int GetBatchCount() {
			return (batchInfo == null) ? 0 : batchInfo.Count();
		}

		/**
		 * Connect to the Server Method
		 * @param ctx Connection state
		 * @param drv Connection settings
		 */
		private void _connect(ConnectionState2 ctx, ConnectionSettings drv) {
			// An existing transport is kept, which lets Connect reconnect on the same connection
			// after a protocol change.
			if (!ctx.HasTransport()) {
				try {
					ctx.Transport = _createTransport("binary", drv);
				} catch (Exception except) {
					throw new LogException("HiveDataContext", except.Message);
				}
			}
			// _createTransport returns null for an auth scheme it does not handle, and that case
			// ends here with an error.
			if (ctx.Transport == null) {
				throw new LogException("HiveDataContext", "The transport could not be created.");
			}

			try {
				if (!ctx.Transport.IsOpen()) {
					ctx.Transport.Open();
				}
				// A new client is built on every connect, so a reconnect replaces the client that
				// was used before.
				ctx.Client = new ThriftClients.ThriftServiceClient(
						new BufferedTransport(ctx.Transport, true, true), m_conn);
				// The settings' offset becomes the session's protocol version and decides which
				// result reader later queries use.
				ctx.ProtocolVersion = drv.ProtocolOffset;
				TOpenSessionReq openReq = new TOpenSessionReq(protocolVersion(ctx.ProtocolVersion));
				TOpenSessionResp openResp = ctx.Client.OpenSession(openReq);
				ThrowIfError(openResp.GetStatus());
				ctx.SessionHandle = openResp.GetSessionHandle();
				logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Opened Session.");
			}
			catch (Exception except) {
				// Every failure while opening is wrapped in a LogException that keeps only the
				// message.
				throw new LogException("HiveDataContext", except.Message);
			}
		}

		/**
		 * Gets information about the server.
		 * @param ctx Connection state
		 * @param drv Connection settings
		 * @return Whether a reconnect is needed
		 */
		private bool _dataModel(ConnectionState2 ctx, ConnectionSettings drv) {
			bool needReConnect = false;

			try {
				// The server name decides ServerType: a DBMS name that contains "spark", in any
				// case, gives 1 and any other name gives 0.
				TGetInfoResp servertype = ctx.Client.GetInfo(new TGetInfoReq(ctx.SessionHandle, InfoType.CLI_DBMS_NAME));
				ThrowIfError(servertype.GetStatus());

				string server = servertype.GetInfoValue().GetStringValue();
				if (server.ToLower().Contains("spark")) {
					ctx.ServerType = 1;
				} else {
					ctx.ServerType = 0;
				}

				TGetInfoResp version = ctx.Client.GetInfo(new TGetInfoReq(ctx.SessionHandle, InfoType.CLI_DBMS_VER));
				ctx.ServerVersion = version.GetInfoValue().GetStringValue();

				// An offset of 0, which comes from the default ProtocolVersion property of 1, asks
				// for detection from the server version: "0.11.x" gives 1, "0.12.x" gives 2, and a
				// string at or above "0.13" gives 6. Each of these asks the caller to reconnect.
				if (info.ProtocolOffset == 0) {
					if (ctx.ServerVersion.StartsWith("0.11")) {
						info.ProtocolOffset = 1;
						needReConnect = true;
					} else if (ctx.ServerVersion.StartsWith("0.12")) {
						info.ProtocolOffset = 2;
						needReConnect = true;
					} else if (ctx.ServerVersion.CompareTo("0.13") >= 0) {
						info.ProtocolOffset = 6;
						needReConnect = true;
					}
				}

				// The detected server version is stored as the _serverversion connection property.
				m_conn.SetConnectionProperty("_serverversion", ctx.ServerVersion);

				// Versions that compare below "0.14", for example "0.12.0", switch batched inserts
				// to the SELECT STACK form.
				if (ctx.ServerVersion.CompareTo("0.14") < 0) {
					drv.UseInsertSelect = true;
				}
			} catch (Exception) {

			}

			return needReConnect;
		}

		/**
		 * Closes the session on the server.
		 */
		private void _disconnect(ConnectionState2 ctx) {
			TCloseSessionResp resp;

			// A non-success status throws before the handle is cleared, so a failed close leaves
			// SessionHandle set.
			resp = ctx.Client.CloseSession(new TCloseSessionReq(ctx.SessionHandle));
			ThrowIfError(resp.GetStatus());
			ctx.SessionHandle = null;
			logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Closed Session.");
		}

		/// <summary>
		/// Returns the batch row's columns in the table's own column order; a table column missing
		/// from the statement becomes a NULL value, so every row has one value per table column.
		/// </summary>
		private SqlCollection<SqlColumn> reArrangeResultMetaData(ColumnInfo[] sourceColumns, SqlCollection<SqlColumn> collection) {
			SqlCollection<SqlColumn> orderedCollection = new SqlCollection<SqlColumn>();

			RenameMap<string, SqlColumn> map = new RenameMap<string, SqlColumn>();
			for (int i = 0; i < collection.Size(); i++) {
				// Statement column names are stored in lower case and looked up by the table's
				// column names.
				map.Put(collection.Get(i).GetColumnName().ToLower(), collection.Get(i));
			}
			string cname = null;
			for (int i = 0; i < sourceColumns.Length; i++) {
				cname = sourceColumns[i].GetColumnName();
				if (map.ContainsKey(cname)) {
					orderedCollection.Add(map.Get(cname));
				} else {
					orderedCollection.Add(new SqlGeneralColumn(sourceColumns[i].GetColumnName(), new SqlValueExpression(new SqlValue(SqlValueType.NULL, "NULL"))));
				}
			}
			return orderedCollection;
		}

		/**
		 * Builds the batched rows as a SELECT STACK query.
		 */
		private CharBuffer updateBatchwithSelect(SqlTable table) {
			CharBuffer qry = new CharBuffer();
			SqlRebuilder formatter = new SqlRebuilder();
			// Produces STACK(n, values of row 1, values of row 2, ...), which turns the n rows
			// into a derived table; for example two rows of a two-column table give STACK (2, a1,
			// b1, a2, b2) in shape.
			qry.Append("SELECT STACK (").Append(batchInfo.Count()).Append(",");

			// Table metadata is read once and decides the column order for every row.
			ColumnInfo[] columns = MetadataReader.GetColumns(m_conn, table.GetCatalog(), table.GetSchema(), table.GetName());

			for (int i = 0; i < batchInfo.Count(); i++) {
				BatchEntry batch = batchInfo.Get(i);
				if (batch.Parameters != null) {
					// Once an entry with parameters sets these options on the shared formatter,
					// they stay in effect for the later entries.
					RebuildOptions options = SqlRebuilder.DefaultOptions.Clone();
					options.SetResolveParameterValues(true);
					formatter.SetBuildOptions(options);

					// Binds the entry's parameter values into its query so the formatter can write
					// them as literals.
					MetadataReader.PrepareParameters(batch.Query, batch.Parameters, null);
				}
				SqlCollection<SqlColumn> collection = this.reArrangeResultMetaData(columns, batch.Query.GetStatement().GetColumns());

				qry.Append(formatter.FormatColumns(collection));

				if (i != batchInfo.Count() - 1) {
					qry.Append(", ");
				}
			}

			qry.Append(")");
			return qry;
		}

		/**
		 * Builds the batched rows as a VALUES list.
		 */
		private CharBuffer insertBatchwithValues(SqlTable table) {
			// Produces "(row 1), (row 2), ..." for a VALUES clause, with each row's values in the
			// table's column order.
			CharBuffer qry = new CharBuffer();
			SqlRebuilder formatter = new SqlRebuilder();

			ColumnInfo[] columns = MetadataReader.GetColumns(m_conn, table.GetCatalog(), table.GetSchema(), table.GetName());

			for (int i = 0; i < batchInfo.Count(); i++) {
				BatchEntry batch = batchInfo.Get(i);
				if (batch.Parameters != null) {
					RebuildOptions options = SqlRebuilder.DefaultOptions.Clone();
					options.SetResolveParameterValues(true);
					formatter.SetBuildOptions(options);

					MetadataReader.PrepareParameters(batch.Query, batch.Parameters, null);
				}
				SqlCollection<SqlColumn> collection = this.reArrangeResultMetaData(columns, batch.Query.GetStatement().GetColumns());

				// Each row is wrapped in parentheses, and rows are separated by ", " with nothing
				// after the last one.
				qry.Append("(").Append(formatter.FormatColumns(collection)).Append(")");

				if (i != batchInfo.Count() - 1) {
					qry.Append(", ");
				}
			}

			return qry;
		}

		/**
		 * Builds one INSERT query for all batched rows.
		 */
		private CharBuffer Build() {
			// Assumes at least one batch entry: both the table and the INSERT head come from entry
			// 0.
			CharBuffer qry = new CharBuffer();
			SqlRebuilder formatter = new SqlRebuilder();
			RebuildOptions options = SqlRebuilder.DefaultOptions.Clone();

			options.SetResolveParameterValues(true);
			formatter.SetBuildOptions(options);

			BatchEntry batch = batchInfo.Get(0);
			SqlStatement stmt = batch.Query.GetStatement();

			// An INSERT statement with no columns plus the table gives just the INSERT head, and
			// the row data is appended after it.
			formatter.SetStatement(new SqlInsertStatement(null));

			formatter.SetTable(stmt.GetTable());

			qry.Append(formatter.Build());

			// UseInsertSelect is true when the property asks for it or the server version is below
			// "0.14"; the rows then come from SELECT T.* over the STACK table instead of a VALUES
			// list.
			if (info.UseInsertSelect) {
				qry.Append(" SELECT T.* FROM (").Append(updateBatchwithSelect(stmt.GetTable()).ToString()).Append(") AS T");
			}
			else {
				qry.Append(" VALUES ").Append(insertBatchwithValues(stmt.GetTable()).ToString());
			}

			return qry;
		}

		/**
		 * Adds the insert to the batch and executes the built INSERT query.
		 */
		private IResultSet insert(ConnectionState2 ctx, HiveConnection conn, SqlParser query, QueryParameterCollection values) {
			// The single insert goes through the batch list, so it also joins any matching rows
			// already batched; the list is cleared once the insert has run.
			AddBatch(query, values);

			// The batch always holds at least this insert here, so Build has an entry 0 to read.
			CharBuffer insertQry = Build();
			try {
				return _executeSql(ctx, insertQry.ToString(), true);
			} finally {
				// The batch is emptied even when the insert fails, but the stored batch error is
				// left as it was.
				batchInfo.Clear();
			}
		}

		/**
		 * Executes the original UPDATE query.
		 */
		private IResultSet update(ConnectionState2 ctx, HiveConnection conn, SqlParser query, QueryParameterCollection values) {
			// The original UPDATE text runs asynchronously and the call waits until the server
			// reports it finished.
			return _executeSql(ctx, query.GetOriginal(), true);
		}

		/**
		 * Executes the original DELETE query.
		 */
		private IResultSet delete(ConnectionState2 ctx, HiveConnection conn, SqlParser query, QueryParameterCollection values) {
			return _executeSql(ctx, query.GetOriginal(), true);
		}

		/**
		 * Executes a SELECT query.
		 *
		 * @param ctx    Connection state
		 * @param drv    Connection settings
		 * @param query  The query structure
		 * @param values Query parameter values
		 * @return ResultSet Return values of the query executed
		 */
		private static IResultSet retrieve(ConnectionState2 ctx, ConnectionSettings drv, SqlParser query, QueryParameterCollection values) {
			// The same builder is used for the count_distinct rewrite and for the result schema
			// given to the paged result set.
			SqlRebuilder builder = new SqlRebuilder();
			string sql;

			if (!drv.DisableCountDistinctRewrite) {
				query = removeCountDistinct(query, builder, drv);
			}

			// With parameter values, the query text is rebuilt with the values filled in and
			// parsed again before it runs.
			if (values != null && values.Size() > 0) {
				sql = query.GetOriginal();
				sql = MetadataReader.ResolveParameters(sql, values);
				query = SqlParser.Parse(sql);
			}

			// PageSize (default 10000) and ResultQueueSize (default 4) go to the result set, which
			// fetches the rows in pages.
			IResultSet result = _execute(ctx, query, drv.PageSize, drv.ResultQueueSize, builder.GetOrderBy());
			return result;
		}

		/**
		 * Replaces count_distinct(x) with count(distinct x).
		 *
		 * @param query Split query information
		 * @return Query with the replaced distinct
		 */
		private static SqlParser removeCountDistinct(SqlParser query, SqlBuilder builder, ConnectionSettings drv) {
			// Repeats the check made by the caller, so the method can be called on its own.
			if (drv.DisableCountDistinctRewrite) {
				return query;
			}

			SqlQueryStatement stmt = query.GetSelect();
			SqlCollection<SqlColumn> columns = stmt.GetColumns();

			for (int i = 0; i < columns.Size(); i++) {
				SqlColumn column = columns.Get(i);

				if (column is SqlFormulaColumn && ExpressionUtil.EqualsIgnoreCase("count_distinct", column.GetColumnName())) {
					// count_distinct(x) becomes count(distinct(x)): a distinct formula that takes
					// the original arguments, wrapped as the only argument of a count formula.
					SqlFormulaColumn formula = new SqlFormulaColumn("distinct", ((SqlFormulaColumn)column).GetParameters());
					SqlCollection<SqlExpression> parameters = new SqlCollection<SqlExpression>();
					parameters.Add(formula);
					SqlFormulaColumn count = new SqlFormulaColumn("count", parameters);
					// The change is written into the statement's own column collection, so the
					// parsed query passed in is changed as well.
					columns.Set(i, count);
				}
			}

			// The builder gets the statement, the changed columns, the criteria and the group-by,
			// and its output is parsed again to form the returned query.
			builder.SetStatement(stmt);
			builder.SetColumns(columns);
			builder.SetCriteria(stmt.GetCriteria());
			builder.SetGroupBy(stmt.GetGroupBy());

			return SqlParser.Parse(builder.Build(), null);
		}

		/**
		 * Executes a query synchronously.
		 *
		 * @param ctx   Connection state
		 * @param query Query to be executed as a string.
		 * @return IResultSet
		 */
		private static IResultSet _executeSql(ConnectionState2 ctx, string query) {
			// Runs synchronously with no status polling.
			IResultSet result = _executeSql(ctx, query, false);
			return result;
		}

		/**
		 * Executes a query and fetches all of its rows.
		 *
		 * @param ctx   Connection state
		 * @param query Query to be executed
		 * @param origin Whether to run the query asynchronously and wait for it
		 * @return IResultSet
		 */
		private static IResultSet _executeSql(ConnectionState2 ctx, string query, bool origin) {
			// Holds the context lock for the whole exchange, so statements on one session never
			// overlap.
			lock (ctx) {
				logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executing Query: " + query);

				TExecuteStatementResp resp;
				TOperationHandle handle;
				if (origin) {
					TExecuteStatementReq req = new TExecuteStatementReq(ctx.SessionHandle, query);
					req.SetRunAsync(true);
					resp = ctx.Client.ExecuteStatement(req);
					ThrowIfError(resp.GetStatus());
					handle = resp.GetOperationHandle();
					TGetOperationStatusReq statusReq = new TGetOperationStatusReq(handle);
					// The first status is taken right after the submit, so a statement that is
					// already finished skips the loop.
					TGetOperationStatusResp statusResp = ctx.Client.GetOperationStatus(
						new TGetOperationStatusReq(handle));
					// The first status is taken before the loop, so a statement that is already
					// finished skips polling. The loop polls with a short delay until
					// FINISHED, and any state other than INITIALIZED, PENDING or RUNNING ends it early.
					while (statusResp.GetOperationState() != OperationState.FINISHED_STATE)
					{
						// Waits 100 ms between status requests.
						Thread.Sleep(100);
						statusResp = ctx.Client.GetOperationStatus(statusReq);
						if (statusResp.GetOperationState() != OperationState.FINISHED_STATE
						   && statusResp.GetOperationState() != OperationState.INITIALIZED_STATE
						   && statusResp.GetOperationState() != OperationState.PENDING_STATE
						   && statusResp.GetOperationState() != OperationState.RUNNING_STATE) {
							// The failed operation is closed before the error is thrown, so its
							// handle is not left open on the server.
							ctx.Client.CloseOperation(new TCloseOperationReq(handle));
							throw new LogException("HiveDataContext", "Error performing operation: " + statusResp.GetErrorMessage());
						}
					}
				} else {
					resp = ctx.Client.ExecuteStatement(new TExecuteStatementReq(ctx.SessionHandle, query));
					ThrowIfError(resp.GetStatus());
					handle = resp.GetOperationHandle();
				}

				// Statements that return no rows, such as SET or USE, close their operation and
				// give an empty result set.
				if (!handle.HasResultSet()) {
					ctx.Client.CloseOperation(new TCloseOperationReq(handle));
					logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executed Query: " + query);
					return new EmptyResultSet();
				}

				TGetResultSetMetadataResp metaResp = ctx.Client.GetResultSetMetadata(new TGetResultSetMetadataReq(handle));
				ThrowIfError(metaResp.GetStatus());

				// All rows are fetched in one call of up to 2147483647 rows and the operation is
				// closed, so the result is read entirely into memory before it is returned.
				TFetchResultsResp results = ctx.Client.FetchResults(
						new TFetchResultsReq(handle, FetchOrientation.FETCH_NEXT,
								2147483647L));
				ThrowIfError(results.GetStatus());
				ctx.Client.CloseOperation(new TCloseOperationReq(handle));

				logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executed Query: " + query);
				if (ctx.ProtocolVersion >= 5) {
					return new ColumnarResultSet(metaResp.GetSchema(), results.GetResults(), null);
				} else {
					return new ColumnValueGetter(metaResp.GetSchema(), results.GetResults(), null);
				}
			}
		}

		/**
		 * Execute the Hive query.
		 * @param ctx Connection state.
		 * @param query The parsed query.
		 * @param fetch_size Fetch size
		 * @param rowscan_size Result queue size
		 * @param orderby Result schema of the rewritten query
		 *
		 * @return Result set that fetches the rows.
		 */
		private static IResultSet _execute(ConnectionState2 ctx, SqlParser query, int fetch_size, int rowscan_size, ResultSchema orderby) {
			// Used for SELECT: it waits for the statement to finish, but the rows are fetched
			// later by the returned result set.
			lock (ctx) {
				logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executing Query: " + query.GetOriginal());

				TExecuteStatementReq req = new TExecuteStatementReq(ctx.SessionHandle, query.GetOriginal());
				req.SetRunAsync(true);
				TExecuteStatementResp resp = ctx.Client.ExecuteStatement(req);
				ThrowIfError(resp.GetStatus());

				TOperationHandle handle = resp.GetOperationHandle();
				TGetOperationStatusReq statusReq = new TGetOperationStatusReq(handle);
				TGetOperationStatusResp statusResp = ctx.Client.GetOperationStatus(
					new TGetOperationStatusReq(handle));
				// The same 100 ms polling as in _executeSql: any state other than finished,
				// initialized, pending or running closes the operation and throws.
				while (statusResp.GetOperationState() != OperationState.FINISHED_STATE)
				{
					Thread.Sleep(100);
					statusResp = ctx.Client.GetOperationStatus(statusReq);
					if (statusResp.GetOperationState() != OperationState.FINISHED_STATE
					   && statusResp.GetOperationState() != OperationState.INITIALIZED_STATE
					   && statusResp.GetOperationState() != OperationState.PENDING_STATE
					   && statusResp.GetOperationState() != OperationState.RUNNING_STATE) {
						ctx.Client.CloseOperation(new TCloseOperationReq(handle));
						throw new LogException("HiveDataContext", "Error performing operation: " + statusResp.GetErrorMessage());
					}
				}

				if (!handle.HasResultSet()) {
					ctx.Client.CloseOperation(new TCloseOperationReq(handle));
					logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executed Query: " + query.GetOriginal());
					return new EmptyResultSet();
				}

				TGetResultSetMetadataResp metaResp = ctx.Client.GetResultSetMetadata(new TGetResultSetMetadataReq(handle));
				ThrowIfError(metaResp.GetStatus());

				logDebug(ctx.ConnectionName, ctx.LogFile, 2, "Executed Query: " + query.GetOriginal());
				if (ctx.ProtocolVersion >= 5) {
					// The open handle, the client and the transport go to the result set instead
					// of being closed here, so rows are fetched in pages later.
					return new ColumnarResultSet(query, metaResp.GetSchema(), handle, ctx.Client, fetch_size, rowscan_size, orderby, ctx.Transport);
				} else {
					return new ColumnValueGetter(query, metaResp.GetSchema(), handle, ctx.Client, fetch_size, rowscan_size, orderby, ctx.Transport);
				}
			}
		}

		/**
		 * Writes a message to the log file.
		 *
		 * @param name
		 *            Connection object name.
		 * @param logfile
		 *            Log path information.
		 * @param loglevel
		 *            Log level.
		 * @param message
		 * 			  Message being logged.
		 */
		private static void logDebug(string name, string logfile, int loglevel, string message) {
			// Logging happens only when a log file path is set; an empty path makes the call do
			// nothing.
			if (!ExpressionUtil.IsNullOrEmpty(logfile)) {
				LogWriter log = LogWriter.Find(logfile);

				int logtype = loglevel;
				// Lines look like "[Connection: name]" followed by a tab and the message.
				string tem = "[Connection: {0}]\t{1}";
				string[] logparam = { name, message };

				log.LogFormatted(logtype, tem, logparam);
			}
		}

		/**
		 * Reads the connection properties into the connection settings.
		 */
		private void unpackConnectionInfo() {
			// transport mode - the transport mode to use. Default == "BINARY"
			info.TransportMode = ExpressionUtil.IfNull(m_conn.GetConnectionProperty("TransportMode"), "BINARY").ToUpper();

			// server name - server name or IP. Default == "localhost"
			info.Host = ExpressionUtil.IfNull(m_conn.GetConnectionProperty("server"), "localhost");

			// port - server port. Default == 10000
			info.Port = ExpressionUtil.ParseInt(m_conn.GetConnectionProperty("port"), 10000);

			// httpPath - Http path. Default == "cliservice"
			info.HttpPath = ExpressionUtil.IfNull(m_conn.GetConnectionProperty("HTTPPath"), "cliservice");

			// username - the username. Default == null
			info.User = m_conn.GetConnectionProperty("user");

			// password - the password. Default == null
			info.Password = m_conn.GetConnectionProperty("password");

			// dbname - database name
			info.Database = m_conn.GetConnectionProperty("database");

			info.UserConnectionName = m_conn.GetConnectionProperty("_userconnection");
			// Values not set in the properties fall back to the defaults given in the calls, for
			// example a PageSize of 10000.
			info.PageSize = m_conn.GetIntegerProperty("PageSize", 10000);
			info.UseSsl = m_conn.GetBooleanProperty("UseSSL", false);
			info.DisableCountDistinctRewrite = m_conn.GetBooleanProperty(HiveConnectionKeys.DisableCountDistinctRewrite, false);
			info.UseInsertSelect = m_conn.GetBooleanProperty("UseInsertSelectSyntax", false);
			info.AuthScheme = ExpressionUtil.IfNull(m_conn.GetConnectionProperty("AuthScheme"), "PLAIN");
			// The property holds a version number counted from 1, and the stored offset is one
			// lower; the default 1 gives offset 0, which makes Connect detect the protocol.
			info.ProtocolOffset = ExpressionUtil.ParseInt(m_conn.GetConnectionProperty("ProtocolVersion"), 1) - 1;

			if (ExpressionUtil.EqualsIgnoreCase(info.AuthScheme, "NOSASL")) {
				// With NOSASL and neither user nor password set, both become "anonymous".
				if (ExpressionUtil.IsNullOrEmpty(info.User) && ExpressionUtil.IsNullOrEmpty(info.Password)) {
					info.User = "anonymous";
					info.Password = "anonymous";
				}
			}

			string kerb_str = m_conn.GetConnectionProperty("KerberosKDC");
			string[] kerb_token = StringUtil2.Tokenize(kerb_str, ":");

			// "host:750" splits into KDC host "host" and port 750; a value with no colon or with
			// more than one is kept whole as the host with port 88. int.Parse throws if the port
			// part is not a number.
			if (kerb_token.Length == 2) {
				info.KerberosHost = kerb_token[0].Trim();
				info.KerberosPort = int.Parse(kerb_token[1].Trim());
			} else {
				info.KerberosHost = kerb_str;
				/* Default is 88 */
				info.KerberosPort = 88;
			}

			info.KerberosRealm = m_conn.GetConnectionProperty("KerberosRealm");
			info.KerberosServicePrincipal = m_conn.GetConnectionProperty("kerberosspn");
			info.KerberosKeytabFile = m_conn.GetConnectionProperty("kerberoskeytabfile");
			info.ResultQueueSize = m_conn.GetIntegerProperty("ResultQueueSize", 4);
			info.LogFilePath = m_conn.GetConnectionProperty("Logfile");

			if (!ExpressionUtil.IsNullOrEmpty(info.LogFilePath)) {
				// Opens the shared log writer with the Verbosity property (default 1) and the
				// maximum file size before any logDebug call can write to it.
				LogWriter.Acquire(info.LogFilePath, m_conn.GetIntegerProperty("Verbosity", 1), m_conn.GetConnectionProperty("maxlogfilesize"));
			}
		}

		/// <summary>
		/// The method argument is passed to the SASL transports only; _connect always passes
		/// "binary". HTTP mode depends on an upper-cased TransportMode, which unpackConnectionInfo
		/// ensures.
		/// </summary>
		private ITransport _createTransport(string method, ConnectionSettings ctx) {
			ITransport transport = null;
			string transportMode = ctx.TransportMode;

			if (transportMode.Equals("HTTP")) {
				OrderedMap keys = new OrderedMap();
				NodeList values = new NodeList();

				// Each key is given the position of its value in the list that follows, so the two
				// must be added in the same order.
				keys.Put("authscheme", 0);
				values.Add(ctx.AuthScheme);
				keys.Put("user", 1);
				values.Add(ctx.User);
				keys.Put("password", 2);
				values.Add(ctx.Password);
				keys.Put("usehttpkeepalive", 3);
				values.Add("true");

				HttpOptions options = new HttpOptions(false);
				options.SetKeys(keys);
				options.SetValues(values);

				ValueArgs parameters = new ValueArgs(new CallParams("thrift", options), true);
				MetadataReader.ApplySslSettings(parameters, m_conn);

				// HTTP mode takes its URL from _constructHttpPath, and the SSL settings are
				// applied to the parameters rather than through UseSsl.
				transport = new HttpThriftTransport(_constructHttpPath(ctx), parameters, ctx.UserConnectionName);
			} else {
				ITransport underlyingTransport = null;
				string authScheme = ctx.AuthScheme;
				if (ctx.UseSsl) {
					ValueArgs parameters = new ValueArgs(new CallParams("thrift"), true);
					MetadataReader.ApplySslSettings(parameters, m_conn);
					underlyingTransport = new SslTransport(ctx.Host, ctx.Port, parameters);
				} else {
					underlyingTransport = new SocketTransport(ctx.Host, ctx.Port);
				}

				// NOSASL uses the raw socket or SSL stream; PLAIN, KERBEROS and LDAP wrap it in a
				// SASL transport, and any other scheme leaves the transport null.
				if (StringUtil2.Compare(authScheme, "NOSASL") == 0) {
					transport = underlyingTransport;
				} else if (StringUtil2.Compare(authScheme, "PLAIN") == 0) {
					transport = new SaslTransport(method, underlyingTransport,
							new PlainAuthSession(ctx.User, ctx.Password));
				} else if (StringUtil2.Compare(authScheme, "KERBEROS") == 0) {
					transport = new SaslTransport(method, underlyingTransport,
							new KerberosCredentials(ctx.KerberosPort, ctx.KerberosHost, ctx.KerberosRealm, ctx.User, ctx.KerberosServicePrincipal, ctx.Password, ctx.KerberosKeytabFile));
				} else if (StringUtil2.Compare(authScheme, "LDAP") == 0) {
					transport = new SaslTransport(method, underlyingTransport,
							new PlainAuthMechanism(ctx.User, ctx.Password));
				}
			}

			return transport;
		}

		private static ThriftProtocolVersion protocolVersion(int protocol) {
			// The offset is cast straight to the Thrift enum, so offset 6 gives the enum member
			// whose value is 6.
			return (ThriftProtocolVersion)protocol;
		}

		private static string _constructHttpPath(ConnectionSettings ctx) {
			string server = ctx.Host;

			/* Checking the format */
			if (!server.StartsWith("http:") && !server.StartsWith("https:")) {
				if (ctx.UseSsl) {
					server = "https://" + server;
				} else {
					server = "http://" + server;
				}
			}

			string httpPath = "";
			int begin = (server.IndexOf("://") + 3);
			// A colon after "://" means the host already names a port, so it is kept as written.
			if (server.IndexOf(':', begin) > 0) {
				httpPath = server;
			} else {
				int slash = server.IndexOf("/", begin);
				if (slash == -1) {
					slash = server.Length;
				}
				httpPath = string.Concat(new object[] { StringUtil2.Substring(server, 0, slash), ":", ctx.Port, StringUtil2.SubstringFrom(server, slash) });
			}

			if (!httpPath.EndsWith("/")) {
				httpPath = httpPath + "/";
			}

			httpPath = httpPath + ctx.HttpPath;
			return httpPath;
		}

		private static string QuoteIdentifier(string name) {
			// Backticks inside the name are doubled, so a`b becomes `a``b`; null gives an empty
			// quoted name.
			return "`" + (name ?? "").Replace("`", "``") + "`";
		}

		public static void ThrowIfError(TStatus status) {
			// Any status other than success throws, and the server's error message becomes the
			// exception message.
			if (status.GetStatusCode() != StatusCode.SUCCESS_STATUS) {
				throw new LogException("HiveDataContext", status.GetErrorMessage());
			}
		}

		private static void CheckSession(ConnectionState2 ctx) {
			if (ctx == null) {
				throw new LogException("HiveDataContext", "The connection object doesn't exist.");
			}
			// Only the context and the transport are checked; a closed session is not detected
			// here.
			if (ctx.Transport == null) {
				throw new LogException("HiveDataContext", "The transport doesn't exist. ");
			}
		}

		/**
		 * Connects to ZooKeeper and builds the server connection string.
		 *
		 * @param connectString ZooKeeper ensemble
		 * @param zooKeeperNamespace ZooKeeper namespace
		 * @param timeout Timeout in milliseconds
		 * @return Hive server Connection String
		 */
		private string applyZooKeeperDiscovery(string connectString, string zooKeeperNamespace, int timeout) {
			ZooKeeperClient curator = null;
			try {
				ZooKeeperOptions watcher = new ZooKeeperOptions();
				// The same timeout in milliseconds limits both the client session and the wait for
				// the connection.
				curator = new ZooKeeperClient(connectString, new TimeSpan(0, 0, 0, 0, timeout), watcher, new ZooKeeperLogAdapter(m_conn.GetLogger()));
				watcher.WaitForConnection(new TimeSpan(0, 0, 0, 0, timeout));
				IEnumerable<string> irange = curator.GetChildren("/" + zooKeeperNamespace, false);
				IEnumerator<string> iterator = irange.GetEnumerator();
				string firstServer = "";
				// Only the first child under the namespace node is used; with no children the name
				// stays empty.
				if (iterator.MoveNext()) {
					firstServer = iterator.Current;
				}
				m_conn.LogMessage("ZooKeeper Hive Server: " + firstServer, 3);

				string serverString = "";

				// The child name is read as ';'-separated key=value pairs; "serverUri=h1:10000"
				// gives "Server=h1;Port=10000;". A value without exactly one colon is skipped.
				foreach (string serveritem in firstServer.Split(';')) {
					string[] split = serveritem.Split('=');
					if (split != null && split.Length == 2 && ExpressionUtil.EqualsIgnoreCase("serverUri", split[0])) {
						string[] serverdetail = split[1].Split(':');
						if (serverdetail != null && serverdetail.Length == 2) {
							serverString = "Server=" + serverdetail[0] + ";Port=" + serverdetail[1] + ";";
						}
					}
				}

				ZooKeeperStat detail = curator.Exists("/" + zooKeeperNamespace + "/" + firstServer, true);

				if (detail != null) {
					byte[] data = curator.GetData("/" + zooKeeperNamespace + "/" + firstServer, null, null);
					m_conn.LogMessage("ZooKeeper Hive Data: " + ExpressionUtil.BytesToString(data), 3);
					// Server and port are taken from the node data only when the child name held
					// no serverUri.
					string connectionInfo = serverString + ZookiperMapping(ExpressionUtil.BytesToString(data), ExpressionUtil.IsNullOrEmpty(serverString));
					m_conn.LogMessage("ZooKeeper Hive Connection String Details: " + connectionInfo, 1);
					return connectionInfo;
				}
				// Reached when the chosen node does not exist; this LogException is not caught by
				// the handler below.
				throw new LogException("ZooKeeper", "ZooKeeper node does not exist.");
			} catch (TimeoutException) {
				// A timeout from the connection wait or the client calls becomes a plain Exception
				// with a fixed message, and the finally block still disposes the client.
				throw new Exception("Timeout: Failed to connect to ZooKeeper.");
			} finally {
				if (curator != null) {
					curator.Dispose();
				}
			}
		}

		/**
		 * Maps the server settings stored in ZooKeeper to connection string
		 * properties.
		 *
		 * @param zookeeperinfo Settings read from ZooKeeper.
		 * @param isHive        Whether server and port are taken from the settings.
		 * @return Connection Strings
		 */
		private string ZookiperMapping(string zookeeperinfo, bool isHive) {
			CharBuffer qb = new CharBuffer();
			// The whole input is lower-cased first, so every value except the auth scheme, which
			// is upper-cased below, is written in lower case.
			foreach (string zookeeperinfoparam in zookeeperinfo.ToLower().Split(';')) {
				string info = null;
				string param = "";
				string value = "";

				// Entries that do not split into exactly one key and one value are skipped.
				string[] infostring = StringUtil2.Tokenize(zookeeperinfoparam, "=");
				if (infostring != null && infostring.Length == 2) {
					param = infostring[0].ToLower();
					value = infostring[1];
				} else {
					continue;
				}

				if (param.Equals("hive.server2.authentication")) {
					info = "AuthScheme=";
					value = value.ToUpper();
					// NONE, PAM and CUSTOM map to PLAIN; any other scheme, such as KERBEROS, is
					// passed on as written.
					if (value.Equals("NONE") || value.Equals("PAM") || value.Equals("CUSTOM")) {
						info += "PLAIN";
					} else {
						info += value;
					}
				} else if (param.Equals("hive.server2.transport.mode")) {
					info = "TransportMode=" + value;
				} else if (param.Equals("hive.server2.use.ssl")) {
					info = "UseSSL=" + value;
				} else if (isHive && param.Equals("hive.server2.thrift.bind.host")) {
					info = "Server=" + value;
				} else if (isHive && param.Equals("hive.server2.thrift.port")) {
					info = "Port=" + value;
				}

				// Known settings are joined with ';', so
				// "hive.server2.transport.mode=http;hive.server2.use.ssl=true" gives
				// "TransportMode=http;UseSSL=true"; unknown keys are dropped.
				if (info != null) {
					if (qb.Length() > 0) {
						qb.Append(";");
					}
					qb.Append(info);
				}
			}

			return qb.ToString();
		}

		/**
		 * Applies the connection string found in ZooKeeper to the connection
		 * properties and reads them again.
		 */
		private void applyConnectionString(string connectionString) {
			try {
				if (!ExpressionUtil.IsNullOrEmpty(connectionString)) {
					ConnectionStringParser parser = new ConnectionStringParser(connectionString);
					ConnectionStringPair pair;
					while ((pair = parser.Next()) != null) {
						if (pair.Key != null) {
							// Each pair overwrites the connection property of the same name, and
							// pairs with a null key are ignored.
							m_conn.SetConnectionProperty(pair.Key, pair.Value);
						}
					}
				}
				// Reading the properties again copies the discovered values into the settings; any
				// failure in parsing or reading becomes the fixed configuration error.
				unpackConnectionInfo();
			} catch (Exception) {
				throw new LogException("ZooKeeper", "ZooKeeper Configuration Error! Please ensure your ZooKeeper properties (e.g. ZooKeeper Namespace) are set correctly.");
			}
		}

		/// <summary>
		/// Plain settings holder; the constructor sets only some fields, and PageSize,
		/// ResultQueueSize, the Kerberos fields and UseInsertSelect keep their zero, null or false
		/// values until unpackConnectionInfo runs.
		/// </summary>
		internal sealed class ConnectionSettings {
			public string TransportMode;
			public string Host;
			public int Port;
			public string User;
			public string Password;
			public string HttpPath;
			public int ProtocolOffset;
			public bool UseSsl;
			public bool DisableCountDistinctRewrite;
			public string Database;
			public string UserConnectionName;
			public string AuthScheme;
			public int KerberosPort;
			public string KerberosHost;
			public string KerberosRealm;
			public string KerberosServicePrincipal;
			public string KerberosKeytabFile;
			public int PageSize;
			public int ResultQueueSize;
			public bool UseInsertSelect;
			public string LogFilePath;

			public ConnectionSettings() {
				TransportMode = "BINARY";
				Host = "localhost";
				Port = 10000;
				User = null;
				Password = null;
				HttpPath = "cliservice";
				ProtocolOffset = 0;
				Database = null;
				UserConnectionName = null;
				AuthScheme = "PLAIN";
				UseSsl = false;
				DisableCountDistinctRewrite = false;
				LogFilePath = "";
			}
		}

		/// <summary>
		/// Per-session state: transport, client and session handle come from _connect, while
		/// ServerType and ServerVersion come from _dataModel. The object is also the lock used
		/// around its Thrift calls.
		/// </summary>
		internal sealed class ConnectionState2 {
			public ITransport Transport;
			public TSessionHandle SessionHandle;
			public ThriftClients.ThriftServiceClient Client;
			public int ProtocolVersion;
			public string ServerVersion;
			public int ServerType;
			public string ConnectionName;
			public string LogFile;

			public bool HasTransport() {
				return Transport != null;
			}

			public ConnectionState2(string connectionName, string logFile) {
				ConnectionName = connectionName;
				LogFile = logFile;
			}
		}

		/// <summary>
		/// Builds column metadata from a DESC statement: CountColumns runs the statement and keeps
		/// the column tree in T, and BuildNode reads child j from that tree, so it depends on the
		/// tree kept by the last CountColumns call.
		/// </summary>
		internal sealed class ColumnDescriber : ColumnBuilder {
			private ConnectionState2 w;
			private ColumnNode T;

			public ColumnDescriber(ConnectionState2 ctx) {
				w = ctx;
			}

			protected internal override int CountColumns(SqlTable table) {
				int mtdCount;
				try {
					T = F(table);
				} catch (Exception) {
					// A failed DESC is reported as zero columns instead of an error.
					return 0;
				}
				mtdCount = T.GetChildCount();

				return mtdCount;
			}

			protected internal override ColumnNode BuildNode(SqlTable table, int j) {
				ColumnNode mtd = T.GetChild(j);
				return mtd;
			}

			private ColumnNode F(SqlTable table) {
				string table_name = table.GetName();
				string database_name = table.GetSchema();

				CharBuffer qry = new CharBuffer();
				// Example: schema s and table t give DESC `s`.`t`; without a schema only the
				// quoted table is described.
				qry.Append("DESC ");
				if (!ExpressionUtil.IsNullOrEmpty(database_name)) {
					qry.Append(QuoteIdentifier(database_name)).Append(".");
				}
				qry.Append(QuoteIdentifier(table_name));

				T = ColumnNode.FromName(table_name);

				IResultSet rs = HiveDataAccess._executeSql(w, qry.ToString());
				try {
					while (rs.Next()) {
						// Column 0 is the column name and column 1 its type; the description in
						// column 2 is read but not used.
						string column_name = (string)rs.GetValue(0, 16);
						string data_type = (string)rs.GetValue(1, 16);
						string description = (string)rs.GetValue(2, 16);

						ColumnNode mtd = ColumnFactory.Create(column_name, data_type, table);
						if (mtd.IsPlain()) {
							T.AddChild(mtd);
						} else {
							// A type that ColumnFactory does not build as a plain column is
							// replaced by a string column of length 2000 with the same name.
							T.AddChild(ColumnNode.ForColumn("string",
										new ColumnInfo(
												0, table.GetCatalog(), table.GetSchema(), table_name, column_name,
												TypeMapper.MapTypeName("string"), 2000, 0, 0, false, true,
												false, true, false, false, false, null, null, null)));
						}
					}
				} finally {
					if (rs != null)
						rs.Close();
				}
				return T;
			}
		}
	}
}
