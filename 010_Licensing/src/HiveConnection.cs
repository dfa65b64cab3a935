/*
 * Manages one data connection. It keeps the connection properties in a normalized map, opens and
 * closes the underlying data access in a fixed order, and answers catalog, schema, table, view,
 * column, index and procedure queries. Open runs OpenConnection, which loads property sections,
 * runtime settings and dynamic defaults, prepares logging and data access, and only at the end
 * marks the connection as connected; Close undoes this through ResetConnectionState. Metadata
 * requests go through QueryTables, QueryColumns and their siblings, which fetch rows through a
 * chain of caching and logging wrappers and then filter and sort them. MetadataSettings caches
 * values read from the properties and is reset whenever a property is stored.
 */
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using EvdeFen.Sql;

namespace Licensing {

  /// <summary>
  /// Base connection: keeps the connection properties, opens and closes the
  /// underlying data access, serves filtered metadata and logs its activity.
  /// </summary>
  internal abstract class HiveConnection : EvdeFen.Sql.IDataConnection, IErrorReporter {
    /// <summary>
    /// Shared lock object for connection-wide synchronization.
    /// </summary>
    public static object SyncRoot = new object();

    /// <summary>
    /// Built on the first IsReservedProperty call and then shared by all instances; its keys are
    /// the entries of the provider's comma-separated supported-feature list.
    /// </summary>
    private static RenameMap<string, bool> reservedProperties;
    /// <summary>
    /// Process-wide counter advanced atomically by NextConnectionLabel, so each instance gets its
    /// own label, starting at "1".
    /// </summary>
    private static long connectionCounter = 0L;

    /// <summary>
    /// Created in the constructor with this connection; it is initialized and refreshed during
    /// OpenConnection, refreshed again whenever a property is stored, and reset on close.
    /// </summary>
    protected internal ConnectionHelper connectionHelper;
    /// <summary>
    /// Created lazily by GetDataAccess, EnsureDataAccess or ConnectTransport and set back to null
    /// by ResetConnectionState, so a reopened connection builds a new one.
    /// </summary>
    private IDataAccess dataAccess;
    /// <summary>
    /// Outermost wrapper of the metadata chain built by GetMetadataAccess; StoreConnectionProperty
    /// rekeys its cache, and ResetConnectionState invalidates it and drops it.
    /// </summary>
    private CachingDataAccess metadataAccess;
    private EvdeFen.Sql.Dialect dialect;
    private EvdeFen.Sql.ILogger logger;
    /// <summary>
    /// Created on first use by GetSessionState and cleared, but kept, when the connection state is
    /// reset.
    /// </summary>
    private ResultDecorator sessionState;
    private ResultCache resultCache;
    /// <summary>
    /// Created by CreateCacheAccess on its first call; ResetConnectionState closes it and drops it
    /// so the next open starts with a new factory.
    /// </summary>
    private DataAccessFactory dataAccessFactory;
    private ITransformListener queryEvaluator;
    private DbOption dbOptions;
    /// <summary>
    /// Created in the constructor; OpenConnection later sets whether custom functions are allowed,
    /// and RegisterFunction adds functions to it.
    /// </summary>
    private FunctionRegistry functionRegistry;
    /// <summary>
    /// Value converter built on first use with the fallback culture; reset to null on close so a
    /// later open picks up a changed culture setting.
    /// </summary>
    private ValueConverter valueConverter;
    /// <summary>
    /// Type converter built on first use with the current culture; reset to null on close like the
    /// value converter.
    /// </summary>
    private ValueConverter typeConverter;
    /// <summary>
    /// Holds settings read from the properties; Reset is called whenever properties change, so the
    /// next Load reads fresh values.
    /// </summary>
    private MetadataSettings metadataSettings;
    private CleanupTask cleanupTask;
    /// <summary>
    /// Holds the optional extension instances created by InitializeExtensions; it must be set
    /// before GetDbOption is called, because that method reads it.
    /// </summary>
    private ProviderExtensions extensions;
    private string userIdentity;
    private string applicationName;

    public int retryCount = -1;
    /// <summary>
    /// All properties keyed by normalized names. ResetConnectionState replaces it with an empty
    /// map, so a closed connection forgets every property.
    /// </summary>
    protected internal RenameMap<string, object> connectionProperties = new RenameMap<string, object>();
    /// <summary>
    /// Carries the edition label, the two cultures and the source and target types that
    /// CreateDataAccessWithOptions and InitializeDialect read.
    /// </summary>
    protected internal ConversionContext connectionStringBuilder = new ConversionContext();
    /// <summary>
    /// Unique per instance; InitializeLogging uses it to build a sink-only log path when no log
    /// file is configured.
    /// </summary>
    private string instanceId = UniqueTokenGenerator.NewToken();
    /// <summary>
    /// Prefixed to every log line by LogMessage and returned for the computed property name
    /// "_userconnection".
    /// </summary>
    private string connectionLabel = null;
    /// <summary>
    /// Set to true only as the last step of OpenConnection, so a failed open leaves it false and
    /// Close then skips disconnecting.
    /// </summary>
    private bool isConnected = false;
    /// <summary>
    /// Optional listener attached to the log writer; when set, InitializeLogging forces a log path
    /// and a minimum verbosity of 3.
    /// </summary>
    private IIntTokenWriter logSink = null;
    private ILabelWriter labelWriter = null;
    private CommandOptions commandOptions = null;
    private IColumnMap fileSystemAccess = null;
    /// <summary>
    /// Defaults that LoadValueModes replaces when the emptyvaluemode or nullvaluemode property is
    /// present at open time.
    /// </summary>
    internal ValueMode emptyValueMode = ValueMode.Empty;
    internal ValueMode nullValueMode = ValueMode.Null;
    private bool inTransaction = false;
    /// <summary>
    /// Result set that CloseHandle closes and clears.
    /// </summary>
    private ResultSetBase resultSet = null;
    /// <summary>
    /// Used by StoreConnectionProperty to remove all whitespace from normalized keys.
    /// </summary>
    private Regex whitespace = new Regex("\\s+");

    public abstract IInstanceFactory CreateTranslator();

    public HiveConnection() : this((string)null) {
    }

    /// <summary>
    /// Extensions are created first because GetDbOption dereferences the extensions field, and the
    /// dialect needs the builder created by the field initializers. The label comes from the shared
    /// counter, and the edition is stored on the builder so Open can print it in its log lines.
    /// </summary>
    public HiveConnection(string edition) {
      InitializeExtensions();
      InitializeDialect();
      connectionLabel = NextConnectionLabel();
      this.connectionHelper = new ConnectionHelper(this);
      functionRegistry = new FunctionRegistry(this);
      connectionStringBuilder.SetLabel(edition);
      metadataSettings = new MetadataSettings();
      // Options are built once here; ResetConnectionState clears them and GetDbOptions rebuilds
      // them on demand.
      dbOptions = SqlDialectRegistry.OptionBuilder.Build();
    }

    #region disconnect/close and open

    /// <summary>
    /// Example: with no catalog property name configured and "catalog" unset, a connection that is
    /// not yet connected gets DbOptions.DefaultCatalog if set, or else the fixed literal; once
    /// connected an unset catalog becomes "". With UpperCaseIdentifiers on, "Sales" is returned as
    /// "SALES".
    /// </summary>
    public string GetCatalogName() {
      string catalog;
      // A provider-specific property name from the options is read in place of the generic
      // "catalog" key; StoreConnectionProperty also copies that property into "catalog".
      string catalogProperty = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CatalogProperty);
      bool flag = !ExpressionUtil.IsNullOrEmpty(catalogProperty);
      if (!flag) {
        catalog = GetConnectionProperty("catalog");
      } else {
        catalog = GetConnectionProperty(catalogProperty);
      }
      // The fallback applies only before connecting: after isConnected is set, a missing catalog
      // stays null here and becomes the empty string below.
      flag = isConnected || catalog != null;
      if (!flag) {
        string defaultCatalog = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.DefaultCatalog);
        flag = ExpressionUtil.IsNullOrEmpty(defaultCatalog);
        if (!flag) {
          catalog = defaultCatalog;
        } else {
          catalog = "EvdeFen";
        }
      }
      flag = !ExpressionUtil.IsNullOrEmpty(catalog);
      if (!flag) {
        catalog = "";
      }
      flag = IsUpperCaseIdentifiers();
      if (flag) {
        catalog = catalog.ToUpper();
      }
      return catalog;
    }

    /// <summary>
    /// Starts from GetSchemaSelection, which is empty unless multiple schemas are allowed, and then
    /// falls back to the configured schema property or "schema". Unlike the catalog, a missing
    /// schema becomes the fixed default literal only before connecting and can come back as null
    /// afterwards; case folding skips null.
    /// </summary>
    public string GetSchemaName() {
      string schema = GetSchemaSelection();
      bool flag = schema == null || schema.Length <= 0;
      if (flag) {
        string schemaProperty = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.SchemaProperty);
        flag = !ExpressionUtil.IsNullOrEmpty(schemaProperty);
        if (!flag) {
          schema = GetConnectionProperty("schema");
        } else {
          schema = GetConnectionProperty(schemaProperty);
        }
      }
      flag = isConnected || schema != null;
      if (!flag) {
        schema = "ApacheHive";
      }
      // The flag holds the negated condition, so upper-casing happens only when
      // UpperCaseIdentifiers is on and a schema exists.
      flag = !IsUpperCaseIdentifiers() || schema == null;
      if (!flag) {
        schema = schema.ToUpper();
      }
      return schema;
    }

    public bool IsConnected() {
      return isConnected;
    }

    /// <summary>
    /// Closes the open result set, if any.
    /// </summary>
    protected internal void CloseHandle() {
      if (resultSet != null) {
        // Errors from closing are ignored so that Close can continue; the field is cleared either
        // way.
        try {
          resultSet.Close();
        } catch (Exception) {
        }
        resultSet = null;
      }
    }

    /// <summary>
    /// On failure, the exception from OpenConnection is logged at level 0 together with the
    /// connection string and then rethrown as a ConnectionException. On success, the opened message
    /// and the connection string are logged at level 2, and ConnectOnOpen can add a live check.
    /// </summary>
    public virtual void Open() {
      CharBuffer sb = new CharBuffer();
      string edition = connectionStringBuilder.GetLabel();

      bool hideConnectionString = false;
      bool mask = false;
      try {
        OpenConnection();
      } catch (Exception e) {
        // The hide and mask flags are read only after OpenConnection has run, so property sections
        // and runtime settings it already stored can change them.
        hideConnectionString = GetBooleanProperty("HideConnectionStringInLog", false);
        mask = GetBooleanProperty("MaskSensitiveConnectionProperties", true);

        sb.Append("Failed to open ApacheHive connection. Version: [19.0.7118.0].");
        if (!ExpressionUtil.IsNullOrEmpty(edition)) {
          sb.Append(" Edition: [" + edition + "].");
        }
        LogMessage(sb.ToString(), 0);
        // HideConnectionStringInLog replaces the whole string; otherwise
        // MaskSensitiveConnectionProperties, true by default, masks the sensitive values inside
        // it.
        LogMessage("Connection String: " + (hideConnectionString ? "***connection string masked***" : BuildConnectionStringWithOptions(false, mask)), 0);

        // A LogException is rethrown unchanged with its stack trace; anything else is wrapped so
        // callers see one exception type.
        if (typeof(LogException).IsInstanceOfType(e)) {
          throw;
        }
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }

      /* determine whether to hide it or not */
      hideConnectionString = GetBooleanProperty("HideConnectionStringInLog", false);
      // Read again on the success path for the same reason as in the failure path: values loaded
      // during OpenConnection must count.
      mask = GetBooleanProperty("MaskSensitiveConnectionProperties", true);

      sb.Append(ResourceText.Format("Opened {0} connection. Version: {1}.", new object[] { "ApacheHive", "19.0.7118.0" }));
      if (!ExpressionUtil.IsNullOrEmpty(edition)) {
        sb.Append(" ").Append(ResourceText.Format("Edition: [{0}].", new object[] { edition }));
      }
      LogMessage(sb.ToString(), 2);
      LogMessage(ResourceText.Format("Connection String: {0}", new object[] { hideConnectionString ? "***connection string masked***" : BuildConnectionStringWithOptions(false, mask) }), 2);

      /* now verify the connection if ConnectOnOpen is set */
      bool connectOnOpen = GetBooleanProperty("ConnectOnOpen", false);
      // ConnectOnOpen adds a TestConnection round trip after the open. If it fails, the error is
      // logged and thrown, but isConnected is already true, so Close will still disconnect.
      if (connectOnOpen) {
        VerifyConnection();
      }
    }

    /// <summary>
    /// Closes the open result set first, then disconnects and resets state only if OpenConnection
    /// finished. Disconnect logs and swallows its own errors, so the catch here mainly sees
    /// failures from ResetConnectionState. The closed message is written before the logger is
    /// released.
    /// </summary>
    public virtual void Close() {
      CloseHandle();
      bool flag;
      try {
        flag = isConnected;
        if (flag) {
          // Disconnect must run before ResetConnectionState, which discards the data access that
          // Disconnect uses.
          Disconnect();
          ResetConnectionState();
        }
      } catch (Exception e) {
        LogMessage("Failed to close ApacheHive connection. " + ExpressionUtil.GetMessage(e), 1);
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }

      LogMessage(ResourceText.Format("Closed {0} connection.", new object[] { "ApacheHive" }), 2);

      // A ConnectionLogger is closed; any other logger is only dropped. After this, GetLogger
      // returns null until InitializeLogging runs again.
      flag = logger != null;
      if (flag) {
        flag = logger is ConnectionLogger;
        if (flag) {
          ((ConnectionLogger)logger).Close();
        }
        logger = null;
      }
    }

    #endregion

    #region db meta-data methods

    public void VerifyConnection() {
      // GetDataAccess only logs creation errors, so this can be null; the resulting exception is
      // then handled by the same catch below.
      IDataAccess myDataAccess = this.GetDataAccess();

      try {
        myDataAccess.TestConnection();
      } catch (Exception e) {
        // The innermost cause is logged at level 1 before rethrowing, so the log keeps the root
        // error even when callers only see the wrapper.
        LogException(e, 1);
        if (typeof(LogException).IsInstanceOfType(e)) {
          throw;
        }
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// Only providers flagged SupportsMultipleCatalogs query the source. Others get one synthetic
    /// entry from GetCatalogName, or none when ReturnCatalog is off. The flag holds the negation,
    /// so the first branch is the multi-catalog case.
    /// </summary>
    public string[] GetCatalogs2() {
      string[] catalogs;
      bool flag = !SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false);
      if (!flag) {
        catalogs = GetMetadataAccess().GetCatalogs();
      } else {
        metadataSettings.Load(this);
        if (!metadataSettings.ReturnCatalog) {
          catalogs = new string[0];
        } else {
          catalogs = new string[] { GetCatalogName() };
        }
      }
      return catalogs;
    }

    /// <summary>
    /// An empty catalog argument is replaced by the current catalog when that is non-empty. Without
    /// multiple-schema support, one synthetic SchemaInfo is returned: its schema is GetSchemaName
    /// when AllowMultipleSchemas is set and the default literal otherwise, and catalog or schema is
    /// nulled when ReturnCatalog or ReturnSchema is off.
    /// </summary>
    public EvdeFen.Sql.SchemaInfo[] GetSchemas2(string catalog) {
      string catalogString = catalog;
      bool flag = ExpressionUtil.IsNullOrEmpty(catalogString) && !ExpressionUtil.IsNullOrEmpty(GetCatalogName());
      if (flag) {
        catalogString = GetCatalogName();
      }
      flag = !SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false);
      if (!flag) {
        return GetMetadataAccess().GetSchemas(catalogString);
      } else {
        metadataSettings.Load(this);
        bool multipleSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.AllowMultipleSchemas, false);
        string schemaString = multipleSchemas ? GetSchemaName() : "ApacheHive";

        return new EvdeFen.Sql.SchemaInfo[] { new EvdeFen.Sql.SchemaInfo(metadataSettings.ReturnCatalog ? catalogString : null, metadataSettings.ReturnSchema ? schemaString : null, (OrderedMap)null) };
      }
    }

    /// <summary>
    /// Raw listing for the data-connection interface. Hidden tables are kept, catalog and schema
    /// are not expanded, and rows stay in source order. ListTablesWithOptions instead uses the
    /// configured expansion and sort and wraps errors.
    /// </summary>
    public virtual EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string tableName) {
      TableQueryOptions options = new TableQueryOptions();
      options.ExpandCatalogSchemas = false;
      options.IncludeHidden = true;
      options.SortResults = false;

      return QueryTables(catalog, schema, tableName, options);
    }

    /// <summary>
    /// Same raw settings as GetTables, applied to views.
    /// </summary>
    public virtual EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string tableName) {
      TableQueryOptions options = new TableQueryOptions();
      options.ExpandCatalogSchemas = false;
      options.IncludeHidden = true;
      options.SortResults = false;

      return QueryViews(catalog, schema, tableName, options);
    }

    /// <summary>
    /// Keeps hidden and internal columns and does not expand tables, so a null or pattern table
    /// name leads to one source call rather than one call per table.
    /// </summary>
    public virtual EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string tableName) {
      ColumnQueryOptions options = new ColumnQueryOptions();
      options.ExpandTables = false;
      options.IncludeHidden = true;
      options.IncludeInternal = true;
      return QueryColumns(catalog, schema, tableName, options);
    }

    /// <summary>
    /// Unlike the other raw getters this one excludes hidden columns, which affects which key
    /// columns feed the primary-key index that QueryIndexes builds.
    /// </summary>
    public virtual EvdeFen.Sql.IndexInfo[] GetIndexes2(string catalog, string schema, string tableName) {
      IndexQueryOptions options = new IndexQueryOptions();
      options.ExpandTables = false;
      options.IncludeHidden = false;
      options.SortResults = false;
      return QueryIndexes(catalog, schema, tableName, options);
    }

    /// <summary>
    /// Raw procedure listing: hidden procedures kept, no catalog or schema expansion, source order.
    /// </summary>
    public virtual EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedureName) {
      ProcedureQueryOptions options = new ProcedureQueryOptions();
      options.ExpandCatalogSchemas = false;
      options.IncludeHidden = true;
      options.SortResults = false;
      return QueryProcedures(catalog, schema, procedureName, options);
    }

    /// <summary>
    /// Does not expand procedures, so a pattern or null name makes a single parameter query that is
    /// filtered afterwards.
    /// </summary>
    public virtual EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedureName) {
      ProcedureParameterQueryOptions options = new ProcedureParameterQueryOptions();
      options.ExpandProcedures = false;
      options.IncludeHidden = true;
      return QueryProcedureParameters(catalog, schema, procedureName, options);
    }

    /// <summary>
    /// Delegates with includeHidden false, so hidden tables are filtered out.
    /// </summary>
    public TableInfoList ListTables(string catalog, string schema, string tableName) {
      return ListTablesWithOptions(catalog, schema, tableName, false);
    }

    /// <summary>
    /// ExpandCatalogSchemas and SortTables default to true when the options leave them unset. Any
    /// failure, even one that is already a LogException, becomes a new ConnectionException with the
    /// original as its inner exception.
    /// </summary>
    public TableInfoList ListTablesWithOptions(string catalog, string schema, string tableName, bool includeHidden) {
      TableQueryOptions options = new TableQueryOptions();
      options.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
      options.IncludeHidden = includeHidden;
      options.SortResults = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);
      try {
        return new TableInfoList(QueryTables(catalog, schema, tableName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    public TableInfoList ListViews(string catalog, string schema, string tableName) {
      return ListViewsWithOptions(catalog, schema, tableName, false);
    }

    /// <summary>
    /// Same option handling and error wrapping as ListTablesWithOptions, applied to views.
    /// </summary>
    public TableInfoList ListViewsWithOptions(string catalog, string schema, string tableName, bool includeHidden) {
      TableQueryOptions options = new TableQueryOptions();
      options.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
      options.IncludeHidden = includeHidden;
      options.SortResults = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SortTables, true);
      try {
        return new TableInfoList(QueryViews(catalog, schema, tableName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// Hidden procedures are excluded, and sorting follows SortProcedures (default true) inside
    /// GetProceduresInternal.
    /// </summary>
    public ProcedureInfoList ListProcedures(string catalog, string schema, string procedureName) {
      return GetProceduresInternal(catalog, schema, procedureName, false);
    }

    /// <summary>
    /// Expands procedures, so a null or pattern name queries parameters one procedure at a time,
    /// and hidden procedures are skipped during that expansion.
    /// </summary>
    public ProcedureParameterInfoList ListProcedureParameters(string catalog, string schema, string procedureName) {
      ProcedureParameterQueryOptions options = new ProcedureParameterQueryOptions();
      options.ExpandProcedures = true;
      options.IncludeHidden = false;

      try {
        return new ProcedureParameterInfoList(QueryProcedureParameters(catalog, schema, procedureName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// Includes internal columns, unlike a plain call to ListColumnsWithOptions with false.
    /// </summary>
    public ColumnCollection ListColumns(string catalog, string schema, string tableName) {
      return ListColumnsWithOptions(catalog, schema, tableName, true);
    }

    /// <summary>
    /// The table name is normalized before the lookup; null is passed through so that every table
    /// is expanded. QueryColumns throws when a named table yields no columns, so a missing table
    /// surfaces here as a ConnectionException.
    /// </summary>
    public ColumnCollection ListColumnsWithOptions(string catalog, string schema, string tableName, bool includeInternal) {
      tableName = (tableName != null) ? ColumnInfoFactory.NormalizeTableName(tableName) : tableName;

      ColumnQueryOptions options = new ColumnQueryOptions();
      options.ExpandTables = true;
      options.IncludeHidden = false;
      options.IncludeInternal = includeInternal;

      try {
        return new ColumnCollection(QueryColumns(catalog, schema, tableName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    public IndexInfoList ListIndexes(string catalog, string schema, string tableName) {
      // Sorted, hidden rows excluded and no per-table expansion, so a null table name makes one
      // index query for the whole scope.
      tableName = (tableName == null) ? null : ColumnInfoFactory.NormalizeTableName(tableName);

      IndexQueryOptions options = new IndexQueryOptions();
      options.ExpandTables = false;
      options.IncludeHidden = false;
      options.SortResults = true;

      try {
        return new IndexInfoList(QueryIndexes(catalog, schema, tableName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// Returns the key columns and the columns that reference another table.
    /// </summary>
    public KeyColumnList GetForeignKeyColumns(string catalog, string schema, string tableName) {
      // Columns come from ListColumns, so internal columns are included and a missing table throws
      // before the loop.
      ColumnCollection columns = ListColumns(catalog, schema, tableName);
      ColumnList<EvdeFen.Sql.ColumnInfo> keyColumns = new ColumnList<EvdeFen.Sql.ColumnInfo>();
      for (int index = 0; index < columns.Count(); index++) {
        EvdeFen.Sql.ColumnInfo column = columns.GetColumn(index);
        bool isKey = column.GetIsKey();
        string reference = column.GetReference();
        bool hasReference = !ExpressionUtil.IsNullOrEmpty(reference);
        // Example: a column referencing "orders.id" is kept, a key column with no reference is
        // kept, and a reference of just "orders" throws at once, so no partial list is returned.
        if (hasReference && reference.IndexOf('.') == -1) {
          throw Localizer.CreateException("ConnectionException", "Reference [{0}] does not contain table name and column name.", new object[] { reference });
        }
        if (isKey || hasReference) {
          keyColumns.Add(column);
        }
      }
      return new KeyColumnList(keyColumns.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
    }

    #endregion

    #region getter and setter methods

    public ResultCache GetSqlBuilder() {
      ResultCache returnVal;
      if (resultCache == null) {
        returnVal = new ResultCache(this);
      } else {
        returnVal = resultCache;
      }
      return returnVal;
    }

    /// <summary>
    /// Creates the data access for the configured cache database.
    /// </summary>
    public IDataAccess CreateCacheAccess(bool shared) {
      // The driver and cache connection string are required and checked before any settings are
      // built. Parsed options are turned into text with string.Concat, so a null value becomes ""
      // instead of being removed; SetOrRemove drops only keys whose value is null.
      if (dataAccessFactory == null) {
        dataAccessFactory = new DataAccessFactory(this);
      }
      string driver = GetConnectionHelper().GetCacheDriver();
      if (ExpressionUtil.IsNullOrEmpty(driver)) {
        throw Localizer.CreateException("CacheException", "No driver for the cache database was configured. Set this with the CacheDriver property.", new object[0]);
      }
      string cacheConnection = GetConnectionHelper().GetCacheConnection();
      if (ExpressionUtil.IsNullOrEmpty(cacheConnection)) {
        throw Localizer.CreateException("CacheException", "The connection string to the cache was not configured. Set this with the CacheConnection property.", new object[0]);
      }
      OrderedMap settings = new OrderedMap();
      ParserOptions parsed = GetParsedConnectionSettings();
      SetOrRemove(settings, "storegmtdatetime", string.Concat(parsed.StoreGmtDateTime));
      SetOrRemove(settings, "datetimestringformat", GetConnectionProperty("DateTimeStringFormat"));
      SetOrRemove(settings, "booleanasbit", GetConnectionProperty("BooleanAsBit"));
      SetOrRemove(settings, "ignoretypeerrors", GetConnectionProperty("ignoretypeerrors"));
      SetOrRemove(settings, "providername", driver);
      SetOrRemove(settings, "connectionstring", cacheConnection);
      SetOrRemove(settings, "commandtimeout", string.Concat(parsed.CommandTimeout));
      SetOrRemove(settings, "tablenamemaxsize", string.Concat(parsed.TableNameMaxSize));
      SetOrRemove(settings, "replaceinvaliddateswithnull", string.Concat(parsed.ReplaceInvalidDatesWithNull));
      SetOrRemove(settings, "bytespercharacter", string.Concat(parsed.BytesPerCharacter));
      // The case-storage flags are passed only when the parsed settings mark them as given, so the
      // cache keeps its own defaults otherwise.
      if (parsed.HasStoresLowercase) {
        SetOrRemove(settings, "storeslowercaseidentifiers", string.Concat(parsed.StoresLowercaseIdentifiers));
      }
      if (parsed.HasStoresUppercase) {
        SetOrRemove(settings, "storesuppercaseidentifiers", string.Concat(parsed.StoresUppercaseIdentifiers));
      }
      SetOrRemove(settings, "schema", GetCacheSchema());
      IDataAccess access;
      // shared picks OpenSharedAccess over OpenAccess on the same factory; the settings map is the
      // same in both cases.
      if (shared) {
        access = dataAccessFactory.OpenSharedAccess(driver, settings);
      } else {
        access = dataAccessFactory.OpenAccess(driver, settings);
      }
      return access;
    }

    /// <summary>
    /// Maps every table used by the statement to its columns.
    /// </summary>
    public RenameMap<string, ColumnCollection> BuildTableMap(EvdeFen.Sql.SqlStatement statement) {
      // Keys are lowercased table names or aliases as produced by CollectTables, with columns
      // listed through ListColumnsWithOptions. A null statement yields an empty map rather than an
      // error.
      RenameMap<string, ColumnCollection> returnVal;
      if (statement != null) {
        RenameMap<string, ColumnCollection> tables = new RenameMap<string, ColumnCollection>();
        CollectTables(statement, tables);
        returnVal = tables;
      } else {
        returnVal = new RenameMap<string, ColumnCollection>();
      }
      return returnVal;
    }

    public ResultDecorator GetSessionState() {
      if (this.sessionState == null) {
        this.sessionState = new ResultDecorator(this);
      }
      return this.sessionState;
    }

    /// <summary>
    /// Returns the normalized key names in map enumeration order, including computed aliases such
    /// as "user", "password", "catalog" and "schema".
    /// </summary>
    public ColumnList<string> ListConnectionPropertyNames() {
      ColumnList<string> names = new ColumnList<string>();
      KeyEnumerator keys = connectionProperties.GetKeys();
      while (keys.HasMoreElements()) {
        string name = (string)keys.NextElement();
        names.Add(name);
      }
      return names;
    }

    /// <summary>
    /// Once connected, only names beginning with an underscore are accepted; other changes are
    /// silently ignored. During OpenConnection isConnected is still false, so every name is stored
    /// there.
    /// </summary>
    public void SetConnectionProperty(string propertyName, string propertyValue) {
      bool store = !IsConnected() || propertyName == null || propertyName.StartsWith("_");
      if (store) {
        StoreConnectionProperty(propertyName, (object)propertyValue);
      }
    }

    /// <summary>
    /// Values stored as objects rather than strings read as null here; GetConnectionPropertyValue
    /// returns them as they are.
    /// </summary>
    public string GetConnectionProperty(string name) {
      object obj = GetConnectionPropertyValue(name);
      string returnVal;
      if (obj is string) {
        returnVal = (string)obj;
      } else {
        returnVal = null;
      }
      return returnVal;
    }

    /// <summary>
    /// Stored properties win over the two computed names, so a stored "_userconnection" hides the
    /// label. The lookup uses the normalized key, while the computed names are matched against the
    /// raw argument ignoring case.
    /// </summary>
    public object GetConnectionPropertyValue(string name) {
      string key = ExpressionUtil.NormalizeKey(name);
      object returnVal;

      if (connectionProperties.ContainsKey((object)key)) {
        returnVal = connectionProperties.Get(key);
      } else if (ExpressionUtil.SameText("_userconnection", name)) {
        returnVal = connectionLabel;
      } else if (ExpressionUtil.SameText("_defaultlocation", name)) {
        string path = GetConnectionProperty("Location");
        if (path == null || path.Length <= 0) {
          try {
            path = new FileInfoProvider(GetClientLocation()).GetFullPath();
          } catch (Exception) {
          }
        } else if (path.StartsWith("file://")) {
          path = ExpressionUtil.FileUrlToPath(path);
        }
        returnVal = path;
      } else {
        returnVal = null;
      }
      return returnVal;
    }

    /// <summary>
    /// Returns the property if found as a boolean value or the default value specified.
    /// </summary>
    public bool GetBooleanProperty(string name, bool defaultVal) {
      // Only LogException from the conversion is turned into the default; a missing property is
      // handled by ToBoolean itself through defaultVal.
      try {
        return ExpressionUtil.ToBoolean(GetConnectionProperty(name), defaultVal);
      } catch (LogException) {
        return defaultVal;
      }
    }

    /// <summary>
    /// Returns the property if found as an integer value or the default value specified.
    /// </summary>
    public int GetIntegerProperty(string name, int defaultVal) {
      // Same pattern as GetBooleanProperty for integers.
      try {
        return ExpressionUtil.ToInt32(GetConnectionProperty(name), defaultVal);
      } catch (LogException) {
        return defaultVal;
      }
    }

    /// <summary>
    /// Only records the flag; StartTransaction, CommitWork and RollbackWork do not change it, so
    /// callers keep it in step themselves.
    /// </summary>
    public void SetInTransaction(bool value) {
      this.inTransaction = value;
    }

    public bool IsInTransaction() {
      return this.inTransaction;
    }

    /// <summary>
    /// Reinitializes logging immediately, so a sink set on an open connection takes effect at once;
    /// with no log file configured, InitializeLogging then writes to a sink-only path.
    /// </summary>
    public void SetLogSink(IIntTokenWriter sink) {
      logSink = sink;
      InitializeLogging();
    }

    /// <summary>
    /// Each line is prefixed with the connection label, and any failure inside logging is
    /// swallowed, so logging never changes control flow.
    /// </summary>
    public void LogMessage(string msg, int verbosity) {
      try {
        EvdeFen.Sql.ILogger l = GetLogger();
        if (l != null) {
          l.Log(verbosity, "", "[Connection: {0}]\t{1}", new string[] { connectionLabel, msg });
        }
      } catch (Exception) {
      }
    }

    /// <summary>
    /// Walks to the innermost exception and logs only that one, skipping wrappers such as the
    /// LogException added by this class.
    /// </summary>
    public void LogException(Exception t, int verbosity) {
      try {
        EvdeFen.Sql.ILogger l = GetLogger();
        if (l != null) {
          Exception tNext = t;
          while (tNext.InnerException != null) {
            tNext = tNext.InnerException;
          }
          l.LogException(verbosity, "", tNext);
        }
      } catch (Exception) {
      }
    }

    /// <summary>
    /// Errors are wrapped as ConnectionException; as in VerifyConnection, a null data access fails
    /// inside the try and is wrapped too.
    /// </summary>
    public void StartTransaction() {
      IDataAccess myDataAccess = this.GetDataAccess();

      try {
        myDataAccess.BeginTransaction();
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    public void CommitWork() {
      IDataAccess myDataAccess = this.GetDataAccess();

      try {
        myDataAccess.CommitTransaction();
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    public void RollbackWork() {
      IDataAccess myDataAccess = this.GetDataAccess();

      try {
        myDataAccess.RollbackTransaction();
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// The level value is passed to the data access unchanged; its meaning is left to that
    /// implementation.
    /// </summary>
    public void SetIsolation(int level) {
      IDataAccess myDataAccess = this.GetDataAccess();

      try {
        myDataAccess.SetIsolationLevel(level);
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    public ConversionContext GetConnectionStringBuilder() {
      return connectionStringBuilder;
    }

    public EvdeFen.Sql.Dialect GetDialect() {
      EvdeFen.Sql.Dialect returnValue = this.dialect;
      return returnValue;
    }

    /// <summary>
    /// Gets the IDataAccess, creating it lazily.
    /// </summary>
    public virtual IDataAccess GetDataAccess() {
      // Creation errors are logged at level 1 and not thrown, so the result may be null; because
      // the field stays null, the next call tries again.
      if (dataAccess == null) {
        try {
          dataAccess = this.CreateDataAccess();
        } catch (Exception e) {
          LogMessage(ExpressionUtil.GetMessage(e), 1);
        }
      }
      return dataAccess;
    }

    /// <summary>
    /// Returns a new <c>IDataAccess</c>.
    /// </summary>
    public virtual IDataAccess CreateDataAccess() {
      DataAccessOptions options;
      // The flag holds the negation: supportenhancedsql set to true selects EnhancedQuery, and
      // anything else selects Default.
      bool flag = !GetBooleanProperty("supportenhancedsql", false);
      if (!flag) {
        options = DataAccessOptions.EnhancedQuery;
      } else {
        options = DataAccessOptions.Default;
      }

      return CreateDataAccessWithOptions(options);
    }

    /// <summary>
    /// Returns a new <c>IDataAccess</c> with the specified options.
    /// </summary>
    public IDataAccess CreateDataAccessWithOptions(DataAccessOptions options) {
      // A source type on the builder takes priority over the registry. The first public
      // constructor with one parameter whose type is IDataConnection or derived from it receives
      // this connection; otherwise the parameterless constructor runs, and options is not used for
      // that type.
      Type type = GetConnectionStringBuilder().GetSourceType();
      if (type != null) {
        ConstructorInfo[] constructors = type.GetConstructors();
        foreach (ConstructorInfo ctor in constructors) {
          ParameterInfo[] param = ctor.GetParameters();
          if (param.Length == 1 && typeof(EvdeFen.Sql.IDataConnection).IsAssignableFrom(param[0].ParameterType)) {
            return (IDataAccess)ctor.Invoke(new object[] { this });
          }
        }
        return (IDataAccess)Activator.CreateInstance(type);
      } else {
        // Without a source type the registry builds the data access and is the only path that
        // receives options.
        return SqlDialectRegistry.CreateDataAccess(this, options);
      }
    }

    public string GetConnectionLabel() {
      return connectionLabel;
    }

    /// <summary>
    /// A null statement gets the connection-wide registry; otherwise the registry supplies a
    /// resolver for that statement.
    /// </summary>
    public EvdeFen.Sql.IFunctionResolver GetFunctionResolver(EvdeFen.Sql.SqlStatement statement) {
      EvdeFen.Sql.IFunctionResolver returnVal;
      if (statement == null) {
        returnVal = functionRegistry;
      } else {
        returnVal = functionRegistry.ForStatement(statement);
      }
      return returnVal;
    }

    /// <summary>
    /// Returns an interface through which all events for a given connection get logged.
    /// </summary>
    public EvdeFen.Sql.ILogger GetLogger() {
      // Returns the logger set up by InitializeLogging; if there is none and a label writer is
      // present, a LabelLogger is built with the current verbosity and kept.
      bool flag = logger != null || labelWriter == null;
      if (!flag) {
        logger = new LabelLogger(labelWriter, this.GetVerbosity());
      }
      return logger;
    }

    public ValueConverter GetTypeConverter() {
      // Built once with the current culture that OpenConnection stored on the builder;
      // ResetConnectionState clears it so the next open uses fresh culture settings.
      if (typeConverter == null) {
        typeConverter = ValueConverter.CreateTypeConverter((EvdeFen.Sql.IDataConnection)this);
        typeConverter.SetCulture(connectionStringBuilder.GetCulture());
      }
      return typeConverter;
    }

    public ValueConverter GetValueConverter() {
      // Uses the fallback culture, which OpenConnection takes from the "culture" property or, when
      // that is empty, from the configured culture name.
      if (valueConverter == null) {
        valueConverter = ValueConverter.CreateValueConverter((EvdeFen.Sql.IDataConnection)this);
        valueConverter.SetCulture(connectionStringBuilder.GetFallbackCulture());
      }
      return valueConverter;
    }

    public IColumnMap GetFileSystemAccess() {
      return fileSystemAccess;
    }

    public void RegisterFunction(EvdeFen.Sql.IFunction function) {
      functionRegistry.Register(function);
    }

    public EvdeFen.Sql.IQueryEvaluation CreateQueryEvaluation() {
      // A configured QueryEvaluation type wins; otherwise NewGeneralEvaluation picks one of the
      // two built-in evaluators. Each call creates a new instance bound to this connection.
      Type type = (Type)GetDbOption(DbOptions.QueryEvaluation);
      EvdeFen.Sql.IQueryEvaluation returnVal = (type == null) ? null : (EvdeFen.Sql.IQueryEvaluation)Activator.CreateInstance(type);
      if (returnVal == null) {
        if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.NewGeneralEvaluation, false)) {
          returnVal = new QueryEvaluator();
        } else {
          returnVal = new LegacyQueryEvaluator();
        }
      }

      returnVal.SetConnection(this);
      return returnVal;
    }

    public ITransformListener GetQueryEvaluator() {
      return this.queryEvaluator;
    }

    public void SetQueryEvaluator(ITransformListener evaluator) {
      this.queryEvaluator = evaluator;
    }

    public void SetUserIdentity(string identity) {
      userIdentity = identity;
    }

    public string GetApplicationName() {
      return applicationName;
    }

    public void SetApplicationName(string name) {
      applicationName = name;
    }

    public void SetCommandOptions(CommandOptions options) {
      commandOptions = options;
    }

    public CommandOptions GetCommandOptions() {
      return commandOptions;
    }

    /// <summary>
    /// Loads the settings first, so callers always see values that match the current properties.
    /// </summary>
    internal MetadataSettings GetMetadataSettings() {
      metadataSettings.Load(this);
      return metadataSettings;
    }

    internal ConnectionHelper GetConnectionHelper() {
      return this.connectionHelper;
    }

    internal EvdeFen.Sql.RebuildOptions GetRebuildOptions() {
      // Example: an open quote "[" and a close quote "]" give the pattern "[{0}]"; if either quote
      // is missing, the preset's own quoting is kept.
      EvdeFen.Sql.RebuildOptions options = EvdeFen.Sql.RebuildOptions.SQLite;
      string openQuote = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.IdentifierOpenQuote, (string)null);
      string closeQuote = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.IdentifierCloseQuote, (string)null);
      if (openQuote != null && closeQuote != null) {
        options.SetIdentifierQuotePattern(openQuote + "{0}" + closeQuote);
      }
      return options;
    }

    internal int GetTimeout() {
      // 15 is used whenever Timeout is missing or fails to parse, because every parse error is
      // swallowed.
      int timeout = 15;
      try {
        timeout = IntConverter.Parse(GetConnectionProperty("Timeout"));
      } catch (Exception) {
      }
      return timeout;
    }

    public string GetLocationPath() {
      string location = GetConnectionProperty("Location");
      string scheme = ExpressionUtil.GetScheme(location);
      if (ExpressionUtil.EqualsIgnoreCase("file", scheme)) {
        location = ExpressionUtil.FileUrlToPath(location);
      }
      location = ExpressionUtil.NormalizePath(location);
      return location == null ? "" : location;
    }

    /// <summary>
    /// Each of these three getters loads settings first and maps an unset value to its default:
    /// false, 1 and false.
    /// </summary>
    public bool GetOfflineOverride() {
      metadataSettings.Load(this);
      return metadataSettings.OfflineOverride.HasValue ? metadataSettings.OfflineOverride.Value : false;
    }

    public int GetVerbosity() {
      metadataSettings.Load(this);
      return metadataSettings.Verbosity.HasValue ? metadataSettings.Verbosity.Value : 1;
    }

    public bool IsOffline() {
      metadataSettings.Load(this);
      return metadataSettings.OfflineSetting.HasValue ? metadataSettings.OfflineSetting.Value : false;
    }

    public EvdeFen.Sql.IDataTypeExtension GetDataTypeExtension() {
      return extensions.dataTypeExtension;
    }

    public EvdeFen.Sql.IFunctionResolver GetFunctionResolverExtension() {
      return extensions.functionResolver;
    }

    internal string GetSchemaLocation() {
      string location;
      // Only with multiple-schema support and a schema that differs from the default literal
      // (ignoring case) does the schema become a subfolder of the location; a null schema also
      // uses the bare location.
      bool flag = !SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas);
      if (!flag) {
        location = this.GetLocationPath();
      } else {
        string schema = GetSchemaName();
        flag = schema != null && !StringUtil2.EqualsIgnoreCase(schema, "ApacheHive");
        if (!flag) {
          location = this.GetLocationPath();
        } else {
          location = ExpressionUtil.AppendFolder(this.GetLocationPath(), schema, false);
        }
      }
      return location;
    }

    internal string GetSchemaSelection() {
      string selection;
      // Returns "" when multiple schemas are not allowed, so GetSchemaName falls through to the
      // schema properties; otherwise "schema" is tried first and then "profile".
      bool flag = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.AllowMultipleSchemas);
      if (!flag) {
        selection = "";
      } else {
        string schema = GetConnectionProperty("schema");
        if (schema == null || schema.Length <= 0) {
          schema = GetConnectionProperty("profile");
        }
        selection = schema;
      }
      return selection;
    }

    internal string GetLogFile() {
      metadataSettings.Load(this);
      // An unset log path is returned as "", which InitializeLogging treats as "no file".
      return metadataSettings.LogFilePath == null ? "" : metadataSettings.LogFilePath;
    }

    internal bool IsUpperCaseIdentifiers() {
      return GetBooleanProperty("UpperCaseIdentifiers", false);
    }

    /// <summary>
    /// Sections are applied in this order, so a key found in several of them ends with the value
    /// from profilesettings. Each section is parsed as a connection string and stored through
    /// StoreConnectionProperty, which normalizes keys and applies aliases.
    /// </summary>
    internal void LoadSettingSections() {
      if (connectionProperties.ContainsKey((object)"other")) {
        LoadSettingsSection((string)connectionProperties.Get("other"));
      }
      if (connectionProperties.ContainsKey((object)"applicationsettings")) {
        LoadSettingsSection((string)connectionProperties.Get("applicationsettings"));
      }
      if (connectionProperties.ContainsKey((object)"profilesettings")) {
        LoadSettingsSection((string)connectionProperties.Get("profilesettings"));
      }
    }

    /// <summary>
    /// Every parsed pair goes through StoreConnectionProperty, which also resets the metadata
    /// settings and rekeys the metadata cache for each key.
    /// </summary>
    internal void LoadSettingsSection(string section) {
      OrderedMap settings = MetadataReader.ParseConnectionString(section);
      KeyEnumerator keys = settings.GetKeys();
      while (keys.HasMoreElements()) {
        string key = (string)keys.NextElement();
        StoreConnectionProperty(key, (object)(string)settings.Get((object)key));
      }
    }

    internal string GetInstanceId() {
      return instanceId;
    }

    public string BuildConnectionString(bool cacheKeyOnly) {
      return BuildConnectionStringWithOptions(cacheKeyOnly, false);
    }

    /// <summary>
    /// Builds a connection string from the stored properties, sorted by name,
    /// optionally limited to cache key properties and with sensitive values masked.
    /// </summary>
    public string BuildConnectionStringWithOptions(bool cacheKeyOnly, bool maskSensitive) {
      // Example: location set to a"b and user set to x give location="a""b";user="x", sorted by
      // name. Non-string values and connectionobject are skipped. With cacheKeyOnly, names
      // starting with an underscore and names IsCacheKeyProperty rejects are left out.
      CharBuffer sb = new CharBuffer();
      NodeList names = new NodeList();
      KeyEnumerator keys = connectionProperties.GetKeys();
      while (keys.HasMoreElements()) {
        string key = (string)keys.NextElement();
        names.Add((object)key);
      }
      // Sorting makes the output independent of the order in which properties were stored, so
      // equal settings always give equal strings.
      names.Sort();
      for (int index = 0; index < names.Count(); index++) {
        string name = (string)names.Get(index);
        object value = connectionProperties.Get(name);
        if (!(value is string)) {
          continue;
        }
        string text = (string)value;
        if (name.Equals("connectionobject")) {
          continue;
        }
        if (cacheKeyOnly && name.StartsWith("_")) {
          continue;
        }
        if (cacheKeyOnly && !IsCacheKeyProperty(name)) {
          continue;
        }
        if (maskSensitive) {
          // cacheconnection holds a whole connection string, so it is masked piece by piece rather
          // than by its name.
          if (name.ToLower().Equals("cacheconnection")) {
            text = ExpressionUtil.MaskConnectionString(text, false);
          } else {
            text = ExpressionUtil.MaskIfSensitive(name, text, ProviderInfo.GetSensitivePropertyNames());
          }
        }
        // Every value is quoted and inner quotes are doubled, so semicolons and equals signs
        // inside values do not split the entries.
        text = "\"" + text.Replace("\"", "\"\"") + "\"";
        if (sb.Length() > 0) {
          sb.Append(";");
        }
        sb.Append(ExpressionUtil.FormatStrings("{0}={1}", new string[] { name, text }));
      }
      return sb.ToString();
    }

    public string GetClientLocation() {
      return this.connectionHelper.GetClientLocation();
    }

    /// <summary>
    /// Tables come first and views follow; nothing is sorted or de-duplicated across the two lists.
    /// </summary>
    public TableInfoList ListTablesAndViews(string catalog, string schema, string tableName, bool includeHidden) {
      TableQueryOptions options = new TableQueryOptions();
      options.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
      options.IncludeHidden = includeHidden;
      options.SortResults = false;
      try {
        TableInfoList tables = new TableInfoList();
        tables.AddRange(QueryTables(catalog, schema, tableName, options));
        tables.AddRange(QueryViews(catalog, schema, tableName, options));
        return tables;
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// When an options extension exists it answers every option and the registry is not consulted.
    /// The extensions field must be set before this is called, which is why the constructor creates
    /// it first.
    /// </summary>
    public object GetDbOption(DbOptions option) {
      EvdeFen.Sql.IProviderOptionsExtension extension = extensions.providerOptionsExtension;
      object value;
      if (extension != null) {
        value = extension.GetConfig(option);
      } else {
        value = SqlDialectRegistry.OptionBuilder.GetConfigAsObject(option);
      }
      return value;
    }

    public bool GetDbFlag(DbOptions option) {
      return GetDbFlagWithDefault(option, false);
    }

    /// <summary>
    /// Non-bool results, including null, give defaultValue.
    /// </summary>
    public bool GetDbFlagWithDefault(DbOptions option, bool defaultValue) {
      object value = GetDbOption(option);
      bool returnVal;
      if (value is bool) {
        returnVal = (bool)value;
      } else {
        returnVal = defaultValue;
      }
      return returnVal;
    }

    /// <summary>
    /// The key check uses the name exactly as given; no normalization is applied here.
    /// </summary>
    public bool IsReservedProperty(string name) {
      if (reservedProperties == null) {
        reservedProperties = new RenameMap<string, bool>();
        string[] features = ExpressionUtil.Split(ProviderInfo.GetSupportedFeatures(), true, ",", true);
        if (features != null) {
          foreach (string feature in features) {
            reservedProperties.Put(feature, true);
          }
        }
      }
      return reservedProperties.ContainsKey((object)name);
    }

    internal EvdeFen.Sql.ColumnInfo[] GetPseudoColumns() {
      // Returns one fixed pseudo column named NextPageToken.
      return new EvdeFen.Sql.ColumnInfo[] {
        new EvdeFen.Sql.ColumnInfo(-1, "", "", "", "", "NextPageToken", "NextPageToken", 16, 225, 0, 0, false, false, false, true, true, false, false, (string)null, (string)null, (OrderedMap)null)
      };
    }

    /// <summary>
    /// Like ListColumnsWithOptions but with no table expansion and no normalization of the table
    /// name; errors are wrapped the same way.
    /// </summary>
    internal ColumnCollection GetColumnsInternal(string catalog, string schema, string tableName, bool includeHidden, bool includeInternal) {
      ColumnQueryOptions options = new ColumnQueryOptions();
      options.ExpandTables = false;
      options.IncludeHidden = includeHidden;
      options.IncludeInternal = includeInternal;
      try {
        return new ColumnCollection(QueryColumns(catalog, schema, tableName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    internal ProcedureInfoList GetProceduresInternal(string catalog, string schema, string procedureName, bool includeHidden) {
      ProcedureQueryOptions options = new ProcedureQueryOptions();
      options.ExpandCatalogSchemas = false;
      options.IncludeHidden = includeHidden;
      // Sorting follows SortProcedures, default true, while catalog and schema are never expanded
      // here.
      options.SortResults = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SortProcedures, true);
      try {
        return new ProcedureInfoList(QueryProcedures(catalog, schema, procedureName, options));
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
    }

    /// <summary>
    /// Rebuilds the options after ResetConnectionState has cleared them, so callers never see null.
    /// </summary>
    protected internal virtual DbOption GetDbOptions() {
      if (dbOptions == null) {
        dbOptions = SqlDialectRegistry.OptionBuilder.Build();
      }
      return dbOptions;
    }

    protected internal string GetCacheCatalog() {
      // An empty value is turned into null so it can be passed straight to SetOrRemove, which then
      // omits the key.
      string catalog = GetConnectionProperty("cachecatalog");
      return ExpressionUtil.IsNullOrEmpty(catalog) ? null : catalog;
    }

    protected internal string GetCacheSchema() {
      string schema = GetConnectionProperty("cacheschema");
      return ExpressionUtil.IsNullOrEmpty(schema) ? null : schema;
    }

    /// <summary>
    /// Clears state in dependency order: session state and helper first, then the cleanup task, the
    /// metadata cache, the cache factory, file access and the HTTP executor slot, and finally the
    /// fields, so the next open rebuilds everything lazily.
    /// </summary>
    internal void ResetConnectionState() {
      ResultDecorator state = GetSessionState();
      state.Clear();
      this.connectionHelper.Reset();
      if (cleanupTask != null) {
        cleanupTask.Run();
      }
      if (metadataAccess != null) {
        metadataAccess.InvalidateEntry();
      }
      if (dataAccessFactory != null) {
        dataAccessFactory.Close();
      }
      if (fileSystemAccess != null) {
        fileSystemAccess.Close();
      }
      HttpV2QueryExecutor.ReleaseConnection(this);
      // A new map rather than a cleared one: all properties are forgotten and must be set again
      // before reopening.
      connectionProperties = new RenameMap<string, object>();
      isConnected = false;
      dataAccess = null;
      metadataAccess = null;
      fileSystemAccess = null;
      typeConverter = null;
      valueConverter = null;
      dbOptions = null;
      dataAccessFactory = null;
    }

    /// <summary>
    /// Checks that the configured location exists, creating the default location when needed.
    /// </summary>
    internal void ValidateLocation() {
      // Locations with an http scheme are not checked at all. For others, the default location is
      // created when missing, and if that fails the location is stored as empty, which skips the
      // existence check below.
      string location = this.GetLocationPath();
      string scheme = ExpressionUtil.GetScheme(location);
      if (!ExpressionUtil.EqualsIgnoreCase("http", scheme)) {
        bool isDefault = false;
        string defaultLocation = ProviderInfo.GetInfoValue("DefaultLocation");
        defaultLocation = ExpressionUtil.NormalizePath(defaultLocation);
        // A location counts as the default only when it equals the normalized default path
        // exactly, with a case-sensitive comparison.
        if (!ExpressionUtil.IsNullOrEmpty(location) && location.Equals(defaultLocation)) {
          isDefault = true;
        }
        if (isDefault && !ExpressionUtil.Exists(location)) {
          try {
            ExpressionUtil.CreateDirectory(defaultLocation);
          } catch (Exception) {
            location = "";
          }
        }
        // The normalized location is written back so later readers see the same value that was
        // checked.
        StoreConnectionProperty("Location", (object)location);
        string schemaLocation = this.GetSchemaLocation();
        // With multiple schemas allowed and a schema folder in use, the schema subfolder is
        // checked rather than the base location.
        bool usesSchemaFolder = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.AllowMultipleSchemas) && schemaLocation != location;
        if (!ExpressionUtil.IsNullOrEmpty(location)) {
          string path = ExpressionUtil.ResolvePath(usesSchemaFolder ? schemaLocation : location);
          if (!ExpressionUtil.Exists(path)) {
            // Only the default location is created on demand; a missing user-given path throws,
            // with a message that mentions the schema subfolder when that is what was checked.
            if (isDefault) {
              ExpressionUtil.CreateDirectory(path);
            } else if (usesSchemaFolder) {
              throw Localizer.CreateException("ConnectionException", "The file or the folder provided in the connection string does not exist. This provider uses multiple schemas so you must ensure a subfolder exists for the specified schema. Location: {0}", new object[] { path });
            } else {
              throw Localizer.CreateException("ConnectionException", "The file or the folder provided in the connection string does not exist. Location: {0}", new object[] { path });
            }
          }
        }
      }
    }

    /// <summary>
    /// Order matters: property sections come first so later steps see them, cultures precede
    /// anything that converts values, and logging is set up before the data access so its errors
    /// can be logged. isConnected is set last, so any exception leaves the connection unopened.
    /// </summary>
    private void OpenConnection() {
      this.LoadSettingSections();
      connectionStringBuilder.SetCulture(GetCurrentCulture());
      connectionStringBuilder.SetFallbackCulture(GetConfiguredCulture());
      // Runs before the runtime settings file is read, so it sees only the Location known at this
      // point.
      ValidateLocation();
      LoadRuntimeSettings();
      // Dynamic properties only fill names still missing, so values from the sections and the
      // runtime settings keep priority.
      LoadDynamicProperties();
      this.connectionHelper.Initialize();
      this.connectionHelper.Refresh(true);
      LoadValueModes();
      InitializeLogging();
      EnsureDataAccess();
      // TransportConnectOnOpen defaults to true; when it is false the transport is not connected
      // during open.
      if (GetBooleanProperty("TransportConnectOnOpen", true)) {
        ConnectTransport();
      }
      // Runs while isConnected is still false, so GetCatalogName and GetSchemaName can supply
      // their pre-connection defaults.
      ApplyDefaultCatalogAndSchema();
      ApplyCustomFunctionSetting();
      InitializeFileSystemAccess();
      isConnected = true;
    }

    /// <summary>
    /// Stores a connection property under its normalized name.
    /// </summary>
    public void StoreConnectionProperty(string name, object value) {
      // Keys are normalized and then stripped of all whitespace. A null value stores nothing but
      // still refreshes the helper, rekeys the cache and resets the metadata settings.
      string key = ExpressionUtil.NormalizeKey(name);
      key = whitespace.Replace(key, string.Empty);
      if (connectionProperties == null) {
        connectionProperties = new RenameMap<string, object>();
      }
      if (value != null) {
        string catalogProperty = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CatalogProperty);
        string schemaProperty = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.SchemaProperty);
        // The provider's own catalog and schema property names are also written under the generic
        // "catalog" and "schema" keys, so GetCatalogName, GetSchemaName and ExpandSchemas find
        // them under either name.
        if (!ExpressionUtil.IsNullOrEmpty(catalogProperty) && ExpressionUtil.EqualsIgnoreCase(key, catalogProperty)) {
          connectionProperties.Put("catalog", value);
        } else if (!ExpressionUtil.IsNullOrEmpty(schemaProperty) && ExpressionUtil.EqualsIgnoreCase(key, schemaProperty)) {
          connectionProperties.Put("schema", value);
        }
        connectionProperties.Put(key, value);
        // The aliases compare the raw name with case-sensitive Equals, so only exactly "uid" and
        // "pwd" are also stored as "user" and "password".
        if (name.Equals("uid")) {
          connectionProperties.Put("user", value);
        }
        if (name.Equals("pwd")) {
          connectionProperties.Put("password", value);
        }
      }
      // Derived state is refreshed on every store, which is why bulk loaders such as
      // LoadSettingsSection cost one refresh per key.
      this.connectionHelper.Refresh(false);
      if (metadataAccess != null) {
        metadataAccess.RekeyCache();
      }
      metadataSettings.Reset();
    }

    /// <summary>
    /// Only providers without multiple-catalog or multiple-schema support get a stored default, and
    /// only when none is set. For them GetCatalogs2 and GetSchemas2 return the synthetic single
    /// entry, so the stored value is the computed current name.
    /// </summary>
    private void ApplyDefaultCatalogAndSchema() {
      if (GetConnectionProperty("catalog") == null) {
        if (!SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false)) {
          string[] catalogs = GetCatalogs2();
          if (catalogs != null && catalogs.Length > 0) {
            StoreConnectionProperty("catalog", (object)catalogs[0]);
          }
        }
      }
      if (GetConnectionProperty("schema") == null) {
        if (!SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false)) {
          EvdeFen.Sql.SchemaInfo[] schemas = this.GetSchemas2(GetCatalogName());
          if (schemas != null && schemas.Length > 0) {
            StoreConnectionProperty("schema", (object)schemas[0].GetSchemaName());
          }
        }
      }
    }

    /// <summary>
    /// Logging is rebuilt from scratch: the current logger is dropped, and a ConnectionLogger is
    /// created only when a log path exists. Any error leaves logging disabled rather than failing
    /// the open.
    /// </summary>
    private void InitializeLogging() {
      try {
        logger = null;
        string logFile = GetLogFile();
        int verbosity = this.GetVerbosity();
        if (ExpressionUtil.IsNullOrEmpty(logFile) && logSink != null) {
          logFile = "SINKEVENT://" + GetInstanceId();
        }
        if (logFile != null && logFile.Length > 0) {
          if (logSink != null) {
            StoreConnectionProperty("logfile", (object)logFile);
            // With a sink, a Verbosity below 3 is raised to 3 and stored. Example: a Verbosity of
            // 1 is stored as 3, while a Verbosity of 5 stays 5.
            int level = ExpressionUtil.ToInt32(GetConnectionProperty("Verbosity"), 3);
            if (level < 3) {
              level = 3;
            }
            StoreConnectionProperty("verbosity", (object)ExpressionUtil.IntToString(level));
          }
          LogWriter writer = LogWriter.Acquire(logFile, verbosity, GetMaxLogFileSize());
          if (logSink != null) {
            writer.SetListener(logSink);
          }
          string prefix = GetConnectionProperty("LogPrefix");
          if (!ExpressionUtil.IsNullOrEmpty(prefix)) {
            writer.SetPrefix(prefix);
          }
          string key = writer.GetKey();
          logger = new ConnectionLogger(key, verbosity);
        }
        // The chosen path is written back under Logfile when it differs, so later reads of the
        // property and the metadata settings report the path actually in use.
        if (!logFile.Equals(GetConnectionProperty("Logfile"))) {
          StoreConnectionProperty("Logfile", (object)logFile);
        }
      } catch (Exception) {
      }
    }

    /// <summary>
    /// Used to resolve relative log paths: the configured location when present, otherwise the
    /// process's current directory.
    /// </summary>
    private string GetWorkingDirectory() {
      string location = this.GetLocationPath();
      if (!ExpressionUtil.IsNullOrEmpty(location)) {
        return location;
      }
      return Directory.GetCurrentDirectory();
    }

    private CultureInfo GetCurrentCulture() {
      return ValueConverter.ResolveCulture("Current");
    }

    /// <summary>
    /// The "culture" property wins; when it is empty the configured culture name is used as the
    /// fallback.
    /// </summary>
    private CultureInfo GetConfiguredCulture() {
      string culture = GetConnectionProperty("culture");
      if (ExpressionUtil.IsNullOrEmpty(culture)) {
        culture = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CultureName);
      }
      return ValueConverter.FindCulture(culture);
    }

    private string GetMaxLogFileSize() {
      return GetConnectionProperty("maxlogfilesize");
    }

    /// <summary>
    /// Loads additional connection properties from the runtime settings file.
    /// </summary>
    private void LoadRuntimeSettings() {
      // The path is read straight from the map under the lowercase key; a non-empty path to a
      // missing file stops the open with a ConnectionException.
      string path = (string)connectionProperties.Get("runtimesettings");
      if (path != null && path.Length > 0) {
        FileInfoProvider file = new FileInfoProvider(path);
        if (!file.Exists()) {
          throw Localizer.CreateException("ConnectionException", "Loading runtime settings failed. The file specified does not exist. File: {0}.", new object[] { path });
        }
        string text = ExpressionUtil.ReadAllText(path);
        int start = 0;
        while (start < text.Length && char.IsWhiteSpace(text[start])) {
          start++;
        }
        int end = text.Length - 1;
        while (end > start && char.IsWhiteSpace(text[end])) {
          end--;
        }
        // Example: a file holding "A=1", a line break, "B=2" and a trailing newline becomes
        // "A=1;B=2", so each line is read as one connection-string entry.
        text = StringUtil2.Substring(text, start, end + 1).Replace("\r\n", "\n").Replace("\n", ";");
        OrderedMap settings = MetadataReader.ParseConnectionString(text);
        KeyEnumerator keys = settings.GetKeys();
        while (keys.HasMoreElements()) {
          string key = (string)keys.NextElement();
          StoreConnectionProperty(key, (object)(string)settings.Get((object)key));
        }
      }
    }

    /// <summary>
    /// Only runs when the options declare dynamic properties. Missing names are written directly to
    /// the map, lowercased and without whitespace, with an empty string when there is no default.
    /// Because this bypasses StoreConnectionProperty, the settings are reset here explicitly.
    /// </summary>
    private void LoadDynamicProperties() {
      if (GetDbOptions().GetHasDynamicProperty()) {
        ColumnList<IPropertyBag> records = GetSysConnectRecords();
        using (NameEnumerator<IPropertyBag> enumerator = records.Enumerate()) {
          while (enumerator.MoveNext()) {
            IPropertyBag record = enumerator.Current;
            string name = record.GetValue("info:name");
            if (name != null) {
              name = ExpressionUtil.RegexReplace(name.ToLower(), "\\s+", "");
              if (!connectionProperties.ContainsKey((object)name)) {
                string defaultValue = record.GetValue("info:default");
                connectionProperties.Put(name, defaultValue == null ? "" : defaultValue);
              }
            }
          }
        }
        metadataSettings.Reset();
      }
    }

    /// <summary>
    /// Reading the schema rows can fail with LogException, in which case an empty list is returned.
    /// Rows whose info:type is SUMMARY, compared ignoring case, are left out.
    /// </summary>
    internal ColumnList<IPropertyBag> GetSysConnectRecords() {
      ColumnList<IPropertyBag> rows;
      try {
        SchemaReader reader = new SchemaReader(this, null);
        rows = reader.ReadSchemaRows("sys_connect.rsd", true);
      } catch (LogException) {
        rows = null;
      }
      ColumnList<IPropertyBag> records = new ColumnList<IPropertyBag>();
      if (rows != null) {
        using (NameEnumerator<IPropertyBag> enumerator = rows.Enumerate()) {
          while (enumerator.MoveNext()) {
            IPropertyBag row = enumerator.Current;
            string type = row.GetValue("info:type");
            if (!ExpressionUtil.EqualsIgnoreCase("SUMMARY", type)) {
              records.Add(row);
            }
          }
        }
      }
      return records;
    }

    /// <summary>
    /// Creates the data access itself if needed, so creation errors here are thrown rather than
    /// only logged. Failures are logged at level 0 and rethrown as LogException; the elapsed time
    /// is logged at level 4 on success.
    /// </summary>
    private void ConnectTransport() {
      CharBuffer sb = new CharBuffer();
      sb.Append("Executed connect: ");
      long start = ArrayCopier.CurrentMillis();
      try {
        if (dataAccess == null) {
          dataAccess = this.CreateDataAccess();
        }
        dataAccess.Connect();
      } catch (Exception e) {
        sb.Append(" Error: " + ExpressionUtil.GetMessage(e));
        LogMessage(sb.ToString(), 0);
        LogException(e, 0);
        if (typeof(LogException).IsInstanceOfType(e)) {
          throw;
        }
        throw new LogException("", ExceptionText.GetMessage(e), e);
      }
      long end = ArrayCopier.CurrentMillis();
      sb.Append("Success: (" + (end - start) + " ms)");
      LogMessage(sb.ToString(), 4);
    }

    /// <summary>
    /// Failures are logged and swallowed, so Close still resets state after a failed disconnect.
    /// </summary>
    private void Disconnect() {
      CharBuffer sb = new CharBuffer();
      sb.Append("Executed sys_disconnect: ");
      long start = ArrayCopier.CurrentMillis();
      try {
        IDataAccess access = GetDataAccess();
        access.Disconnect();
      } catch (Exception e) {
        sb.Append(" Error: " + ExpressionUtil.GetMessage(e));
        LogMessage(sb.ToString(), 0);
        LogException(e, 0);
        return;
      }
      long end = ArrayCopier.CurrentMillis();
      sb.Append("Success: (" + (end - start) + " ms)");
      LogMessage(sb.ToString(), 4);
    }

    private void ApplyCustomFunctionSetting() {
      // allowcustomfunctions defaults to false, so custom functions are refused unless the
      // property enables them.
      functionRegistry.SetAllowCustom(GetBooleanProperty("allowcustomfunctions", false));
    }

    /// <summary>
    /// Same lazy creation as GetDataAccess: failures are logged at level 1, and the connection
    /// opens anyway with no data access.
    /// </summary>
    private void EnsureDataAccess() {
      if (dataAccess == null) {
        try {
          dataAccess = this.CreateDataAccess();
        } catch (Exception e) {
          LogMessage(ExpressionUtil.GetMessage(e), 1);
        }
      }
    }

    /// <summary>
    /// Three sources are tried in order: the builder's target type, a dialect object in the
    /// options, and finally the parser's default processor, so the dialect is never left null.
    /// </summary>
    private void InitializeDialect() {
      if (this.dialect == null) {
        try {
          Type type = GetConnectionStringBuilder().GetTargetType();
          if (type != null) {
            this.dialect = (EvdeFen.Sql.Dialect)Activator.CreateInstance(type);
          }
        } catch (Exception e) {
          LogMessage(ExpressionUtil.GetMessage(e), 1);
        }
      }
      if (this.dialect == null) {
        object option = SqlDialectRegistry.OptionBuilder.GetConfigAsObject(DbOptions.Dialect);
        if (option is EvdeFen.Sql.Dialect) {
          this.dialect = (EvdeFen.Sql.Dialect)option;
        }
      }
      if (this.dialect == null) {
        this.dialect = EvdeFen.Sql.SqlParser.GetDialectProcessor();
      }
    }

    /// <summary>
    /// Each extension is created in its own try, so a failing type does not stop the others. The
    /// first two lookups run while providerOptionsExtension is still null and therefore read the
    /// registry; the function resolver lookup goes through the options extension if one was
    /// created.
    /// </summary>
    private void InitializeExtensions() {
      extensions = new ProviderExtensions();
      Type type;
      try {
        type = (Type)GetDbOption(DbOptions.DataTypeExtensionClass);
        extensions.dataTypeExtension = (type == null) ? null : (EvdeFen.Sql.IDataTypeExtension)Activator.CreateInstance(type);
      } catch (Exception e) {
        LogMessage(ExpressionUtil.GetMessage(e), 1);
      }
      try {
        type = (Type)GetDbOption(DbOptions.ProviderOptionsExtensionClass);
        EvdeFen.Sql.IProviderOptionsExtension optionsExtension = (type == null) ? null : (EvdeFen.Sql.IProviderOptionsExtension)Activator.CreateInstance(type);
        if (optionsExtension != null) {
          // The options extension gets this connection before Initialize runs, so it can read
          // connection state during initialization.
          AttachConnection(optionsExtension);
          optionsExtension.Initialize();
        }
        extensions.providerOptionsExtension = optionsExtension;
      } catch (Exception e) {
        LogMessage(ExpressionUtil.GetMessage(e), 1);
      }
      try {
        type = (Type)GetDbOption(DbOptions.FunctionResolverExtension);
        EvdeFen.Sql.IFunctionResolver resolver = (type == null) ? null : (EvdeFen.Sql.IFunctionResolver)Activator.CreateInstance(type);
        AttachConnection(resolver);
        extensions.functionResolver = resolver;
      } catch (Exception e) {
        LogMessage(ExpressionUtil.GetMessage(e), 1);
      }
    }

    /// <summary>
    /// Values are read only when present, so the field defaults stay in effect otherwise.
    /// </summary>
    private void LoadValueModes() {
      if (connectionProperties.ContainsKey((object)"emptyvaluemode")) {
        emptyValueMode = ValueMode.ParseEmpty((string)connectionProperties.Get("emptyvaluemode"));
      }
      if (connectionProperties.ContainsKey((object)"nullvaluemode")) {
        nullValueMode = ValueMode.ParseNull((string)connectionProperties.Get("nullvaluemode"));
      }
    }

    private void InitializeFileSystemAccess() {
      if (fileSystemAccess == null) {
        string location = this.GetLocationPath();
        // Only a location ending in ".APIP", ignoring case, gets file system access; otherwise the
        // field stays null.
        if (ExpressionUtil.EndsWith(location, ".APIP", true)) {
          fileSystemAccess = new ApiProfileAccess(location);
        }
      }
    }

    /// <summary>
    /// With a configured key list, a name counts when its lowercase form occurs anywhere in the
    /// list text, so "user" also matches a list containing "username". Without a list, every name
    /// except schemacacheduration and other counts.
    /// </summary>
    private bool IsCacheKeyProperty(string name) {
      bool isKey = false;
      string keyProperties = SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CacheKeyProperties);
      if (!ExpressionUtil.IsNullOrEmpty(keyProperties)) {
        if (keyProperties.IndexOf(name.ToLower()) != -1) {
          isKey = true;
        }
      } else {
        if (!(name.ToLower().Equals("schemacacheduration") || name.ToLower().Equals("other"))) {
          isKey = true;
        }
      }
      return isKey;
    }

    /// <summary>
    /// Combines the columns of every table in map order. A name and alias already present raises an
    /// error, so an unqualified wildcard over tables that share a column name fails.
    /// </summary>
    private ColumnCollection MergeColumns(RenameMap<string, ColumnCollection> tables) {
      ColumnCollection merged = new ColumnCollection();
      KeyEnumerator keys = tables.GetKeys();
      while (keys.HasMoreElements()) {
        string key = keys.NextElement().ToString();
        ColumnCollection columns = tables.Get(key);
        for (int index = 0; index < columns.Count(); index++) {
          EvdeFen.Sql.ColumnInfo column = columns.GetColumn(index);
          if (!merged.Contains(column.GetColumnName(), column.GetColumnAlias())) {
            merged.Add(column);
          } else {
            throw new ExceptionText(Localizer.Format("The column name [{0}] already exists.", new object[] { column.GetColumnName() }));
          }
        }
      }
      return merged;
    }

    /// <summary>
    /// An unqualified wildcard takes the statement table's columns when that table is in the map
    /// and otherwise merges all tables; both replace anything collected so far. Named columns are
    /// looked up in the lowercased table entry, with qualified names resolved through the statement
    /// first.
    /// </summary>
    private ColumnCollection ResolveSelectColumns(EvdeFen.Sql.SqlStatement statement, RenameMap<string, ColumnCollection> tables) {
      ColumnCollection columns = new ColumnCollection();
      foreach (EvdeFen.Sql.SqlColumn column in statement.GetColumns()) {
        if (column is EvdeFen.Sql.SqlWildcardColumn) {
          EvdeFen.Sql.SqlTable table = column.GetTable();
          if (table == null) {
            string tableName = statement.GetTableName();
            if (!tables.ContainsKey((object)tableName.ToLower())) {
              columns = MergeColumns(tables);
            } else {
              columns = tables.Get(tableName.ToLower());
            }
          } else if (tables.ContainsKey((object)table.GetName().ToLower())) {
            columns = tables.Get(table.GetName().ToLower());
          }
        } else {
          EvdeFen.Sql.SqlTable table = column.GetTable();
          if (table == null) {
            EvdeFen.Sql.SqlTable statementTable = statement.GetTable();
            if (statementTable != null && tables.ContainsKey((object)statementTable.GetName().ToLower())) {
              ColumnCollection tableColumns = tables.Get(statementTable.GetName().ToLower());
              if (tableColumns.Contains(column.GetColumnName(), column.GetAlias())) {
                columns.Add(tableColumns.Find(column.GetColumnName(), column.GetAlias()));
              }
            }
          } else {
            string resolvedName = statement.GetResolvedTableName(table.GetName());
            if (tables.ContainsKey((object)resolvedName.ToLower())) {
              ColumnCollection tableColumns = tables.Get(resolvedName.ToLower());
              if (tableColumns.Contains(statement.GetResolvedColumn(resolvedName, column.GetColumnName()).GetColumnName(), column.GetAlias())) {
                columns.Add(tableColumns.Find(statement.GetResolvedColumn(resolvedName, column.GetColumnName()).GetColumnName(), column.GetAlias()));
              }
            }
          }
        }
      }
      return columns;
    }

    /// <summary>
    /// Common table expressions are registered first, so later references in the FROM list or joins
    /// find their columns in the map. multipleTables is true with more than one FROM table or any
    /// join, and tells CollectTable to flatten column flags.
    /// </summary>
    private void CollectTables(EvdeFen.Sql.SqlStatement statement, RenameMap<string, ColumnCollection> tables) {
      if (statement.GetWithClause() != null) {
        foreach (EvdeFen.Sql.SqlTable table in statement.GetWithClause()) {
          if (table.GetQuery() != null) {
            CollectTables((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables);
            tables.Put(table.GetValidName().ToLower(), ResolveSelectColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables));
          }
        }
      }
      bool multipleTables = false;
      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlJoin> joins = null;
      EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlTable> fromTables = null;
      if (statement is EvdeFen.Sql.SqlQueryStatement) {
        joins = ((EvdeFen.Sql.SqlQueryStatement)statement).GetJoins();
        if (statement is EvdeFen.Sql.SqlSelectStatement) {
          fromTables = ((EvdeFen.Sql.SqlSelectStatement)statement).GetTables();
        }
      }
      if ((fromTables != null && fromTables.Size() > 1) || (joins != null && joins.Size() > 0)) {
        multipleTables = true;
      }
      if (joins != null) {
        foreach (EvdeFen.Sql.SqlJoin join in joins) {
          if (join.GetTable() != null) {
            CollectTable(join.GetTable(), tables, multipleTables);
          }
        }
      }
      if (fromTables != null) {
        foreach (EvdeFen.Sql.SqlTable table in fromTables) {
          CollectTable(table, tables, multipleTables);
        }
      }
      if (statement.GetTable() != null) {
        CollectTable(statement.GetTable(), tables, multipleTables);
      }
    }

    /// <summary>
    /// A subquery is collected first and then registered under its lowercased valid name. A nested
    /// join is followed instead of the table's own join chain. A named table that is not a
    /// table-valued function is listed once, with columns from ListColumnsWithOptions plus the
    /// PseudoColumns setting.
    /// </summary>
    private void CollectTable(EvdeFen.Sql.SqlTable table, RenameMap<string, ColumnCollection> tables, bool multipleTables) {
      if (table.GetQuery() != null) {
        CollectTables((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables);
        tables.Put(table.GetValidName().ToLower(), ResolveSelectColumns((EvdeFen.Sql.SqlStatement)table.GetQuery(), tables));
      }
      if (table.GetNestedJoin() != null) {
        EvdeFen.Sql.SqlTable nested = table.GetNestedJoin();
        if (nested != null) {
          CollectTable(nested, tables, multipleTables);
        }
      } else {
        if (table.GetJoin() != null) {
          EvdeFen.Sql.SqlTable joined = table.GetJoin().GetTable();
          if (joined != null) {
            CollectTable(joined, tables, multipleTables);
          }
        }
        if (table.GetTableValueFunction() == null && !ExpressionUtil.IsNullOrEmpty(table.GetName())) {
          string key = table.GetValidName().ToLower();
          if (!tables.ContainsKey((object)key)) {
            string pseudoColumns = GetConnectionProperty("PseudoColumns");
            ColumnCollection columns = ListColumnsWithOptions(table.GetCatalog(), table.GetSchema(), table.GetName(), true).WithPseudoColumns(table.GetName(), false, pseudoColumns);
            // With several tables involved, columns are copied through ToPlainColumns, which
            // clears key and other flags.
            if (multipleTables) {
              columns = ToPlainColumns(columns);
            }
            tables.Put(key, columns);
          }
        }
      }
    }

    /// <summary>
    /// Only targets that implement ISupportConnection receive the connection; others, and null, are
    /// left alone.
    /// </summary>
    private void AttachConnection(object target) {
      if (target is EvdeFen.Sql.ISupportConnection) {
        ((EvdeFen.Sql.ISupportConnection)target).SetConnection(this);
      }
    }

    #endregion

    #region metadata queries

    /// <summary>
    /// Fetches rows through the metadata chain, then filters and optionally sorts them. In
    /// full-metadata mode one unfiltered call is made and every non-kind-0 pattern becomes a
    /// filter. Otherwise kind-1 catalog and schema values go to the source, and patterns of kinds
    /// 2, 3 and 4 are filtered afterwards.
    /// </summary>
    internal EvdeFen.Sql.TableInfo[] QueryTables(string catalog, string schema, string tableName, TableQueryOptions options) {

      /* acquire data interface */
      IDataAccess myDataAccess = GetMetadataAccess();

      /* normalize input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vTableName = LikePattern.Parse(tableName, "TableName");

      TableInfoList cols = new TableInfoList();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();
      // QueryFullMetadata is a list of category names; "Tables" in it, matched ignoring case,
      // switches to a single unfiltered fetch.
      if (IndexOfIgnoreCase((string[])GetDbOption(DbOptions.QueryFullMetadata), "Tables") > -1) {
        cols.AddRange(myDataAccess.GetTables(null, null, null));
        if (vCatalog.MatchKind != 0) {
          filters.Add(vCatalog);
        }
        if (vSchema.MatchKind != 0) {
          filters.Add(vSchema);
        }
        if (vTableName.MatchKind != 0) {
          filters.Add(vTableName);
        }
      } else {
        string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
        string schemaName = (vSchema.MatchKind == 1) ? schema : null;
        string tableNameName = null;
        // The table name is passed to the source only when the options declare
        // SupportsMetadataTableExactFilter; otherwise it is always applied as a filter after the
        // fetch.
        if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false)) {
          tableNameName = (vTableName.MatchKind == 1) ? tableName : null;
        }

        /* expand filter */
        if (options.ExpandCatalogSchemas) {
          // With expansion on, one source call is made per catalog and schema pair from
          // ExpandSchemas, which fills unset names from the connection properties.
          ColumnList<EvdeFen.Sql.SchemaInfo> schemas = this.ExpandSchemas(catalogName, schemaName);
          using (NameEnumerator<EvdeFen.Sql.SchemaInfo> enumerator = schemas.Enumerate()) {
            while (enumerator.MoveNext()) {
              EvdeFen.Sql.SchemaInfo xSchema = enumerator.Current;
              cols.AddRange(myDataAccess.GetTables(xSchema.GetCatalogName(), xSchema.GetSchemaName(), tableNameName));
            }
          }
        } else {
          cols.AddRange(myDataAccess.GetTables(catalogName, schemaName, tableNameName));
        }

        /* apply the remaining filtering */
        if (IsPatternFilter(vCatalog)) {
          filters.Add(vCatalog);
        }
        if (IsPatternFilter(vSchema)) {
          filters.Add(vSchema);
        }
        // When the table name was not passed down, its pattern is added as a filter whatever its
        // kind.
        if (tableNameName == null) {
          filters.Add(vTableName);
        }
      }

      // This filter is added only when hidden rows are not wanted.
      if (!options.IncludeHidden) {
        filters.Add(new LikePattern(1001, null, "TableName"));
      }

      cols.ApplyFilters(filters);
      if (options.SortResults) {
        cols.Sort();
      }

      return cols.ToArray();
    }

    /// <summary>
    /// Mirrors QueryTables step by step, with the "Views" category and GetViews.
    /// </summary>
    internal EvdeFen.Sql.TableInfo[] QueryViews(string catalog, string schema, string tableName, TableQueryOptions options) {

      /* acquire data interface */
      IDataAccess myDataAccess = GetMetadataAccess();

      /* normalize input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vTableName = LikePattern.Parse(tableName, "TableName");

      TableInfoList cols = new TableInfoList();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();
      if (IndexOfIgnoreCase((string[])GetDbOption(DbOptions.QueryFullMetadata), "Views") > -1) {
        cols.AddRange(myDataAccess.GetViews(null, null, null));
        if (vCatalog.MatchKind != 0) {
          filters.Add(vCatalog);
        }
        if (vSchema.MatchKind != 0) {
          filters.Add(vSchema);
        }
        if (vTableName.MatchKind != 0) {
          filters.Add(vTableName);
        }
      } else {
        string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
        string schemaName = (vSchema.MatchKind == 1) ? schema : null;
        string tableNameName = null;
        if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMetadataTableExactFilter, false)) {
          tableNameName = (vTableName.MatchKind == 1) ? tableName : null;
        }

        /* expand filter */
        if (options.ExpandCatalogSchemas) {
          ColumnList<EvdeFen.Sql.SchemaInfo> schemas = this.ExpandSchemas(catalogName, schemaName);
          using (NameEnumerator<EvdeFen.Sql.SchemaInfo> enumerator = schemas.Enumerate()) {
            while (enumerator.MoveNext()) {
              EvdeFen.Sql.SchemaInfo xSchema = enumerator.Current;
              cols.AddRange(myDataAccess.GetViews(xSchema.GetCatalogName(), xSchema.GetSchemaName(), tableNameName));
            }
          }
        } else {
          cols.AddRange(myDataAccess.GetViews(catalogName, schemaName, tableNameName));
        }

        /* apply the remaining filtering */
        if (IsPatternFilter(vCatalog)) {
          filters.Add(vCatalog);
        }
        if (IsPatternFilter(vSchema)) {
          filters.Add(vSchema);
        }
        if (tableNameName == null) {
          filters.Add(vTableName);
        }
      }

      if (!options.IncludeHidden) {
        filters.Add(new LikePattern(1001, null, "TableName"));
      }

      /* merge result */
      cols.ApplyFilters(filters);
      if (options.SortResults) {
        cols.Sort();
      }

      return cols.ToArray();
    }

    /// <summary>
    /// Tables whose names start with "sys_", ignoring case, use a new MetadataDataAccess with the
    /// raw arguments and no pattern filtering. All others go through the metadata chain. A named
    /// table that ends with no columns after filtering throws.
    /// </summary>
    internal EvdeFen.Sql.ColumnInfo[] QueryColumns(string catalog, string schema, string tableName, ColumnQueryOptions options) {

      /* acquire data interface */
      IDataAccess myDataAccess;
      if (tableName != null && tableName.ToLower().StartsWith("sys_")) {
        myDataAccess = new MetadataDataAccess(this);
      } else {
        myDataAccess = GetMetadataAccess();
      }

      /* normalize input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vTableName = LikePattern.Parse(tableName, "TableName");

      ColumnCollection cols = new ColumnCollection();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();

      if (myDataAccess is MetadataDataAccess) {
        cols.AddRange(myDataAccess.GetColumns(catalog, schema, tableName));
      } else {
        if (IndexOfIgnoreCase((string[])GetDbOption(DbOptions.QueryFullMetadata), "Columns") > -1) {
          cols.AddRange(myDataAccess.GetColumns(null, null, null));
          if (vCatalog.MatchKind != 0) {
            filters.Add(vCatalog);
          }
          if (vSchema.MatchKind != 0) {
            filters.Add(vSchema);
          }
          if (vTableName.MatchKind != 0) {
            filters.Add(vTableName);
          }
        } else {
          // Unlike QueryTables, a kind-1 table name is always passed to the source here. Expansion
          // lists tables and views first and then queries columns table by table, and only when no
          // table name was passed down, ExpandTables is set and ExpandCatalogSchemas (default
          // true) allows it.
          string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
          string schemaName = (vSchema.MatchKind == 1) ? schema : null;
          string tableNameName = (vTableName.MatchKind == 1) ? tableName : null;

          /* expand filter */
          if (tableNameName == null && options.ExpandTables && SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true)) {
            TableQueryOptions vOptions = new TableQueryOptions();
            vOptions.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
            vOptions.IncludeHidden = options.IncludeHidden;
            vOptions.SortResults = false;
            EvdeFen.Sql.TableInfo[] tables = QueryTables(catalogName, schemaName, tableNameName, vOptions);
            EvdeFen.Sql.TableInfo[] views = QueryViews(catalogName, schemaName, tableNameName, vOptions);
            int tableCount = (tables == null) ? 0 : tables.Length;
            int viewCount = (views == null) ? 0 : views.Length;
            for (int index = 0; index < (tableCount + viewCount); index++) {
              EvdeFen.Sql.TableInfo tbl = (index < tableCount) ? tables[index] : views[index - tableCount];
              cols.AddRange(myDataAccess.GetColumns(tbl.GetCatalogName(), tbl.GetSchemaName(), tbl.GetTableName()));
            }
          } else {
            cols.AddRange(myDataAccess.GetColumns(catalogName, schemaName, tableNameName));
          }

          if (IsPatternFilter(vCatalog)) {
            filters.Add(vCatalog);
          }
          if (IsPatternFilter(vSchema)) {
            filters.Add(vSchema);
          }
          // The table-name pattern is filtered here only for pattern kinds, since a kind-1 name
          // was already passed down.
          if (IsPatternFilter(vTableName)) {
            filters.Add(vTableName);
          }
        }
      }

      if (!options.IncludeHidden) {
        filters.Add(new LikePattern(1001, null, "TableName"));
      }

      // This filter is added only when internal columns are not wanted, in addition to the hidden
      // filter above.
      if (!options.IncludeInternal) {
        filters.Add(new LikePattern(1002, null, "TableName"));
      }

      if (options.IncludePseudoColumns) {
        cols.AddRange(this.GetPseudoColumns());
      }

      /* merge result */
      cols.ApplyFilters(filters);
      // Checked after filtering, so a table whose columns are all hidden or internal also counts
      // as missing.
      if (tableName != null && cols.Count() <= 0) {
        throw Localizer.CreateException("ConnectionException", "Unable to retrieve columns for table [{0}].", new object[] { tableName == null ? "<NULL>" : tableName });
      }

      return cols.ToArray();
    }

    /// <summary>
    /// The procedure name is never passed to the source; its pattern is always applied as a filter
    /// after fetching, while kind-1 catalog and schema values are passed down.
    /// </summary>
    internal EvdeFen.Sql.SpInfo[] QueryProcedures(string catalog, string schema, string procedureName, ProcedureQueryOptions options) {

      /* acquire data interface */
      IDataAccess myDataAccess = GetMetadataAccess();

      /* normalize input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vProcedureName = LikePattern.Parse(procedureName, "ProcedureName");

      ProcedureInfoList cols = new ProcedureInfoList();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();
      if (IndexOfIgnoreCase((string[])GetDbOption(DbOptions.QueryFullMetadata), "Procedures") > -1) {
        cols.AddRange(myDataAccess.GetProcedures(null, null, null));
        if (vCatalog.MatchKind != 0) {
          filters.Add(vCatalog);
        }
        if (vSchema.MatchKind != 0) {
          filters.Add(vSchema);
        }
        if (vProcedureName.MatchKind != 0) {
          filters.Add(vProcedureName);
        }
      } else {
        string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
        string schemaName = (vSchema.MatchKind == 1) ? schema : null;

        /* expand filter */
        if (options.ExpandCatalogSchemas) {
          ColumnList<EvdeFen.Sql.SchemaInfo> schemas = this.ExpandSchemas(catalogName, schemaName);
          using (NameEnumerator<EvdeFen.Sql.SchemaInfo> enumerator = schemas.Enumerate()) {
            while (enumerator.MoveNext()) {
              EvdeFen.Sql.SchemaInfo xSchema = enumerator.Current;
              cols.AddRange(myDataAccess.GetProcedures(xSchema.GetCatalogName(), xSchema.GetSchemaName(), null));
            }
          }
        } else {
          cols.AddRange(myDataAccess.GetProcedures(catalogName, schemaName, null));
        }

        if (IsPatternFilter(vCatalog)) {
          filters.Add(vCatalog);
        }
        if (IsPatternFilter(vSchema)) {
          filters.Add(vSchema);
        }
        // Added whatever the pattern kind, because the name was not sent to the source.
        filters.Add(vProcedureName);
      }

      if (!options.IncludeHidden) {
        filters.Add(new LikePattern(1001, null, "ProcedureName"));
      }

      /* merge result */
      cols.ApplyFilters(filters);

      if (options.SortResults) {
        cols.Sort();
      }

      return cols.ToArray();
    }

    /// <summary>
    /// With ExpandProcedures set and no kind-1 name, procedures are listed first and parameters are
    /// fetched one procedure at a time. The hidden setting only affects that procedure listing; no
    /// hidden filter is applied to the parameters themselves.
    /// </summary>
    internal EvdeFen.Sql.SpParameterInfo[] QueryProcedureParameters(string catalog, string schema, string procedureName, ProcedureParameterQueryOptions options) {

      /* acquire data interface */
      IDataAccess myDataAccess = GetMetadataAccess();

      /* normalize input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vProcedureName = LikePattern.Parse(procedureName, "ProcedureName");

      ProcedureParameterInfoList cols = new ProcedureParameterInfoList();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();
      if (IndexOfIgnoreCase((string[])GetDbOption(DbOptions.QueryFullMetadata), "SPParameters") > -1) {
        cols.AddRange(myDataAccess.GetProcedureParameters(null, null, null));
        if (vCatalog.MatchKind != 0) {
          filters.Add(vCatalog);
        }
        if (vSchema.MatchKind != 0) {
          filters.Add(vSchema);
        }
        if (vProcedureName.MatchKind != 0) {
          filters.Add(vProcedureName);
        }
      } else {
        string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
        string schemaName = (vSchema.MatchKind == 1) ? schema : null;
        string procedureNameName = (vProcedureName.MatchKind == 1) ? procedureName : null;

        /* expand filter */
        if (procedureNameName == null && options.ExpandProcedures) {
          // ExpandCatalogSchemas defaults to true here, so the procedure listing walks every
          // catalog and schema pair.
          ProcedureQueryOptions vOptions = new ProcedureQueryOptions();
          vOptions.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
          vOptions.IncludeHidden = options.IncludeHidden;
          vOptions.SortResults = false;
          EvdeFen.Sql.SpInfo[] procedures = QueryProcedures(catalogName, schemaName, procedureNameName, vOptions);
          if (procedures != null) {
            foreach (EvdeFen.Sql.SpInfo osi in procedures) {
              cols.AddRange(myDataAccess.GetProcedureParameters(osi.GetCatalogName(), osi.GetSchemaName(), osi.GetProcedureName()));
            }
          }
        } else {
          cols.AddRange(myDataAccess.GetProcedureParameters(catalogName, schemaName, procedureNameName));
        }

        if (IsPatternFilter(vCatalog)) {
          filters.Add(vCatalog);
        }
        if (IsPatternFilter(vSchema)) {
          filters.Add(vSchema);
        }
        if (IsPatternFilter(vProcedureName)) {
          filters.Add(vProcedureName);
        }
      }

      /* merge result */
      cols.ApplyFilters(filters);

      return cols.ToArray();
    }

    /// <summary>
    /// Key columns become entries of a synthetic primary-key index, and native indexes from the
    /// source are added only where no entry exists yet for the same catalog, schema, table and
    /// column. A source without index support, which throws UnsupportedException, leaves only the
    /// synthetic entries.
    /// </summary>
    internal EvdeFen.Sql.IndexInfo[] QueryIndexes(string catalog, string schema, string tableName, IndexQueryOptions options) {

      /* normalize catalog, schema, table input */
      LikePattern vCatalog = LikePattern.Parse(catalog, "CatalogName");
      LikePattern vSchema = LikePattern.Parse(schema, "SchemaName");
      LikePattern vTableName = LikePattern.Parse(tableName, "TableName");
      string catalogName = (vCatalog.MatchKind == 1) ? catalog : null;
      string schemaName = (vSchema.MatchKind == 1) ? schema : null;
      string tableNameName = (vTableName.MatchKind == 1) ? tableName : null;

      IndexInfoList returnCols = new IndexInfoList();
      ColumnList<LikePattern> filters = new ColumnList<LikePattern>();
      ColumnQueryOptions constraints = new ColumnQueryOptions();
      constraints.ExpandTables = true;
      constraints.IncludeHidden = options.IncludeHidden;
      constraints.IncludeInternal = true;

      // Goes through QueryColumns with table expansion, so a named table with no columns throws
      // before any index work.
      EvdeFen.Sql.ColumnInfo[] colInfo = this.QueryColumns(catalogName, schemaName, tableNameName, constraints);

      /* key columns make up the primary key index */
      for (int index = 0; index < colInfo.Length; index++) {
        // Example: key column "id" of table "orders" becomes an entry of index
        // "ORDERS_PRIMARYKEY", unique and primary, ordered by the column ordinal.
        EvdeFen.Sql.ColumnInfo ri = colInfo[index];
        if (ri.GetIsKey()) {
          returnCols.Add(new EvdeFen.Sql.IndexInfo(ri.GetCatalogName(),
                                                 ri.GetSchemaName(),
                                                 ri.GetTableName(),
                                                 ri.GetTableName().ToUpper() + "_PRIMARYKEY",
                                                 ri.GetColumnName(),
                                                 true,
                                                 true,
                                                 3,
                                                 "A",
                                                 ri.GetOrdinal(),
                                                 (OrderedMap)null));
        }
      }

      try {
        IDataAccess myDataAccess = GetMetadataAccess();

        // Without a kind-1 table name and with ExpandTables, indexes are fetched table by table
        // over tables and views; hidden tables are never included in this expansion.
        if (tableNameName == null && options.ExpandTables) {
          TableQueryOptions tOptions = new TableQueryOptions();
          tOptions.ExpandCatalogSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.ExpandCatalogSchemas, true);
          tOptions.IncludeHidden = false;
          tOptions.SortResults = false;
          EvdeFen.Sql.TableInfo[] tables = QueryTables(catalogName, schemaName, tableNameName, tOptions);
          EvdeFen.Sql.TableInfo[] views = QueryViews(catalogName, schemaName, tableNameName, tOptions);

          int tableCount = (tables == null) ? 0 : tables.Length;
          int viewCount = (views == null) ? 0 : views.Length;
          int counter = 0;
          int totalTablesAndViews = tableCount + viewCount;
          while (counter < totalTablesAndViews) {
            EvdeFen.Sql.TableInfo table = (counter < tableCount) ? tables[counter]
                                                  : views[counter - tableCount];
            EvdeFen.Sql.IndexInfo[] indexInfos = myDataAccess.GetIndexes(table.GetCatalogName(),
                                                            table.GetSchemaName(),
                                                            table.GetTableName());
            // Duplicates are checked per column, so a native index on a key column does not
            // replace the synthetic primary-key entry for it.
            foreach (EvdeFen.Sql.IndexInfo dri in indexInfos) {
              if (returnCols.FindIndex(dri.GetCatalogName(),
                                       dri.GetSchemaName(),
                                       dri.GetTableName(),
                                       dri.GetColumnName()) < 0) {
                returnCols.Add(dri);
              }
            }
            ++counter;
          }
        } else {
          EvdeFen.Sql.IndexInfo[] indexInfos = myDataAccess.GetIndexes(catalogName,
                                                      schemaName,
                                                      tableNameName);
          foreach (EvdeFen.Sql.IndexInfo dri in indexInfos) {
            if (returnCols.FindIndex(dri.GetCatalogName(),
                                     dri.GetSchemaName(),
                                     dri.GetTableName(),
                                     dri.GetColumnName()) < 0) {
              returnCols.Add(dri);
            }
          }
        }
      } catch (UnsupportedException) {
      }

      if (IsPatternFilter(vCatalog)) {
        filters.Add(vCatalog);
      }

      if (IsPatternFilter(vSchema)) {
        filters.Add(vSchema);
      }

      if (IsPatternFilter(vTableName)) {
        filters.Add(vTableName);
      }

      returnCols.ApplyFilters(filters);
      // Only ListIndexes requests sorting; the raw GetIndexes2 keeps insertion order.
      if (options.SortResults) {
        returnCols.Sort();
      }

      return returnCols.GetAllIndexes();
    }

    /// <summary>
    /// Returns the catalog/schema pairs to query for the given catalog and schema.
    /// </summary>
    private ColumnList<EvdeFen.Sql.SchemaInfo> ExpandSchemas(string catalog, string schema) {
      // Turns catalog and schema arguments into the list of pairs to query, filling a null name
      // from the provider's own property or the generic one when the provider supports that level.
      // Each of the four cases of catalog and schema support builds the list in its own way;
      // errors are wrapped as ConnectionException.
      string[] catalogList = null;

      ColumnList<EvdeFen.Sql.SchemaInfo> retVal = new ColumnList<EvdeFen.Sql.SchemaInfo>();

      bool supportsCatalog = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false);
      bool supportsSchema = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false);
      if (supportsCatalog && catalog == null) {
        if (!ExpressionUtil.IsNullOrEmpty(GetConnectionProperty(SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CatalogProperty)))) {
          catalog = GetConnectionProperty(SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.CatalogProperty));
        } else if (!ExpressionUtil.IsNullOrEmpty(GetConnectionProperty("catalog"))) {
          catalog = GetConnectionProperty("catalog");
        }
      }
      if (supportsSchema && schema == null) {
        if (!ExpressionUtil.IsNullOrEmpty(GetConnectionProperty(SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.SchemaProperty)))) {
          schema = GetConnectionProperty(SqlDialectRegistry.OptionBuilder.GetConfigAsString(DbOptions.SchemaProperty));
        } else if (!ExpressionUtil.IsNullOrEmpty(GetConnectionProperty("schema"))) {
          schema = GetConnectionProperty("schema");
        }
      }
      try {
        // With both levels supported, a single catalog or every catalog from GetCatalogs2 is
        // paired with either the given schema or every schema that GetSchemas2 reports for it.
        if (supportsCatalog && supportsSchema) {
          if (catalog != null) {
            catalogList = new string[] { catalog };
          } else {
            catalogList = GetCatalogs2();
          }
          if (catalogList != null && catalogList.Length > 0) {
            if (schema == null) {
              foreach (string nativeCatalog in catalogList) {
                EvdeFen.Sql.SchemaInfo[] schemaInfoList = this.GetSchemas2(nativeCatalog);
                if (schemaInfoList != null) {
                  foreach (EvdeFen.Sql.SchemaInfo si in schemaInfoList) {
                    retVal.Add(si);
                  }
                }
              }
            } else {
              foreach (string nativeCatalog in catalogList) {
                retVal.Add(new EvdeFen.Sql.SchemaInfo(nativeCatalog, schema, (OrderedMap)null));
              }
            }
          }
        } else if (supportsCatalog && !supportsSchema) {
          if (catalog == null) {
            catalogList = GetCatalogs2();
            for (int index = 0; (catalogList != null) && (index < catalogList.Length); index++) {
              retVal.Add(new EvdeFen.Sql.SchemaInfo(catalogList[index], schema, (OrderedMap)null));
            }
          } else {
            retVal.Add(new EvdeFen.Sql.SchemaInfo(catalog, schema, (OrderedMap)null));
          }
        } else if (!supportsCatalog && supportsSchema) {
          if (schema == null) {
            EvdeFen.Sql.SchemaInfo[] collection = this.GetSchemas2((string)null);
            if (collection != null) {
              foreach (EvdeFen.Sql.SchemaInfo si in collection) {
                retVal.Add(si);
              }
            }
          } else {
            retVal.Add(new EvdeFen.Sql.SchemaInfo(catalog, schema, (OrderedMap)null));
          }
        } else {
          // Neither level supported: one pair with the names as given, possibly both null, so the
          // caller makes a single source call.
          retVal.Add(new EvdeFen.Sql.SchemaInfo(catalog, schema, (OrderedMap)null));
        }
      } catch (Exception e) {
        throw new LogException("ConnectionException", ExceptionText.GetMessage(e), e);
      }
      return retVal;
    }

    /// <summary>
    /// Returns the logging, optionally caching, metadata access for this connection.
    /// </summary>
    private CachingDataAccess GetMetadataAccess() {
      // Built once as a chain: the caching wrapper, then an optional MetadataCacheAccess when
      // cachemetadata is true, then LoggingDataAccess around the data access. cachemetadata is
      // read only when the chain is built; ResetConnectionState drops it so the next open reads it
      // again.
      if (metadataAccess == null) {
        IDataAccess access = GetDataAccess();
        access = new LoggingDataAccess(access, this);
        if (GetBooleanProperty("cachemetadata", false)) {
          access = new MetadataCacheAccess(this, access);
        }
        metadataAccess = new CachingDataAccess(this, access);
      }
      return metadataAccess;
    }

    /// <summary>
    /// Parses the full connection string, including underscore names; any parse error gives default
    /// settings rather than failing the caller.
    /// </summary>
    public ParserOptions GetParsedConnectionSettings() {
      ParserOptions settings;
      try {
        settings = ParserOptions.Parse(BuildConnectionString(false), null, null);
      } catch (Exception) {
        settings = new ParserOptions();
      }
      return settings;
    }

    #endregion

    #region static methods

    /// <summary>
    /// Copies each column with its position as ordinal and fixed flags: binary type 0, not
    /// generated, not owned, not hidden, nullable, not read-only, not a key, not auto-increment and
    /// no reference. Names, aliases, sizes and descriptions are kept.
    /// </summary>
    private static ColumnCollection ToPlainColumns(ColumnCollection columns) {
      ColumnList<EvdeFen.Sql.ColumnInfo> plain = new ColumnList<EvdeFen.Sql.ColumnInfo>();
      if (columns != null) {
        for (int index = 0; index < columns.Count(); index++) {
          EvdeFen.Sql.ColumnInfo column = columns.GetItem(index);
          EvdeFen.Sql.ColumnInfo copy = EvdeFen.Sql.ColumnInfo.CreateFrom(column, index, column.GetCatalogName(), column.GetSchemaName(), column.GetTableName(), column.GetTableAlias(), column.GetColumnName(), column.GetColumnAlias(), column.GetDataType(), 0, column.GetColumnSize(), column.GetPrecision(), column.GetScale(), false, false, false, true, false, false, false, column.GetDescription(), (string)null);
          plain.Add(copy);
        }
      }
      return new ColumnCollection(plain.ToArray());
    }

    /// <summary>
    /// Keys are lowercased. A null value removes any earlier entry instead of storing null, so
    /// later settings can cancel earlier ones.
    /// </summary>
    private static void SetOrRemove(OrderedMap settings, string name, string value) {
      string key = name.ToLower();
      if (value == null) {
        if (settings.ContainsKey((object)key)) {
          settings.Remove(key);
        }
      } else {
        settings.Put((object)key, (object)value);
      }
    }

    internal static string NextConnectionLabel() {
      // Interlocked keeps labels distinct when connections are constructed on several threads at
      // once.
      string retval = Interlocked.Increment(ref connectionCounter).ToString();
      return retval;
    }

    /// <summary>
    /// Returns -1 for a null list as well as for no match, so a missing QueryFullMetadata option
    /// means no category is fetched in full.
    /// </summary>
    private static int IndexOfIgnoreCase(string[] values, string value) {
      if (values != null) {
        for (int index = 0; index < values.Length; index++) {
          if (ExpressionUtil.EqualsIgnoreCase(values[index], value)) {
            return index;
          }
        }
      }
      return -1;
    }

    /// <summary>
    /// Kinds 2, 3 and 4 are treated as patterns that must be filtered after the fetch; kind 1
    /// values are passed to the source instead.
    /// </summary>
    private static bool IsPatternFilter(LikePattern pattern) {
      return pattern.MatchKind == 4 || pattern.MatchKind == 2 || pattern.MatchKind == 3;
    }

    #endregion

    /// <summary>
    /// Logs every metadata query and applies the catalog, schema and case settings to its results.
    /// </summary>
    internal sealed class LoggingDataAccess : EvdeFen.Sql.ProxyIDataAccess {

      /// <summary>
      /// The owning connection, used for logging and for its metadata settings and options.
      /// </summary>
      private HiveConnection connection;

      public LoggingDataAccess(EvdeFen.Sql.IDataAccess inner, HiveConnection connection) : base(connection, inner) {
        this.connection = connection;
      }

      /// <summary>
      /// Logs before and after the call with the elapsed time and result count, and logs failures
      /// at level 1 before rethrowing. When ReturnCatalog is off, a non-null result is replaced by
      /// an empty array.
      /// </summary>
      public override string[] GetCatalogs() {
        connection.LogMessage(ResourceText.Format("Executing catalog query.", new object[0]), 2);

        long exT = ArrayCopier.CurrentMillis();

        try {
          string[] returnVal = GetNext().GetCatalogs();
          if (returnVal != null) {
            connection.metadataSettings.Load(connection);
            MetadataSettings opt = connection.metadataSettings;
            if (!opt.ReturnCatalog) {
              returnVal = new string[0];
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed catalog query,", new object[0]), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);
          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed catalog query,", new object[0]), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Rewrites entries only when ReturnCatalog or ReturnSchema is off: a new array is filled,
      /// with copies whose disabled names are nulled and unchanged entries reused, so the array
      /// from the source is left as it was.
      /// </summary>
      public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
        connection.LogMessage(ResourceText.Format("Executing schema query: [{0}].", new object[] { catalog == null ? "<NULL>" : catalog }), 2);
        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.SchemaInfo[] returnVal = GetNext().GetSchemas(catalog);
          if (returnVal != null) {
            connection.metadataSettings.Load(connection);
            MetadataSettings opt = connection.metadataSettings;
            if (!(opt.ReturnCatalog && opt.ReturnSchema)) {
              EvdeFen.Sql.SchemaInfo[] sink = new EvdeFen.Sql.SchemaInfo[returnVal.Length];

              for (int index = 0; index < returnVal.Length; index++) {
                EvdeFen.Sql.SchemaInfo ii = returnVal[index];
                string tableCatalog = ii.GetCatalogName();
                string tableSchema = ii.GetSchemaName();
                bool convert = false;
                if (!opt.ReturnCatalog && tableCatalog != null) {
                  tableCatalog = null;
                  convert = true;
                }
                if (!opt.ReturnSchema && tableSchema != null) {
                  tableSchema = null;
                  convert = true;
                }
                if (convert) {
                  sink[index] = EvdeFen.Sql.SchemaInfo.CreateFrom(ii, tableCatalog, tableSchema);
                } else {
                  sink[index] = ii;
                }
              }
              returnVal = sink;
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed schema query: [{0}],", new object[] { catalog == null ? "<NULL>" : catalog }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed schema query: [{0}],", new object[] { catalog == null ? "<NULL>" : catalog }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Delegates to GetTablesOrViews, which applies the Tables filter and the name settings, and
      /// logs the count and elapsed time.
      /// </summary>
      public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table) {
        connection.LogMessage(ResourceText.Format("Executing table schema query: [{0}].", new object[] { table == null ? "<NULL>" : table }), 2);

        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.TableInfo[] returnVal = GetTablesOrViews(catalog, schema, table, TableKind.Table);

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed table schema query: Table: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed table schema query: Table: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Same as GetTables with the Views filter; with ReturnViewsAsTables the types are changed to
      /// TABLE inside GetTablesOrViews.
      /// </summary>
      public override EvdeFen.Sql.TableInfo[] GetViews(string catalog, string schema, string table) {
        connection.LogMessage(ResourceText.Format("Executing view schema query: [{0}].", new object[] { table == null ? "<NULL>" : table }), 2);

        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.TableInfo[] returnVal = GetTablesOrViews(catalog, schema, table, TableKind.View);

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed view schema query: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed view schema query: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Rows are rewritten in place in the array the source returned: disabled catalog or schema
      /// names are nulled, names are upper-cased when asked, and in full-metadata mode ordinals are
      /// renumbered per table.
      /// </summary>
      public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
        connection.LogMessage(ResourceText.Format("Executing column schema query: [{0}].", new object[] { table == null ? "<NULL>" : table }), 2);
        long exT = ArrayCopier.CurrentMillis();

        try {
          EvdeFen.Sql.ColumnInfo[] returnVal = GetNext().GetColumns(catalog, schema, table);
          connection.metadataSettings.Load(connection);
          bool upperCase = connection.metadataSettings.UpperCaseIdentifiers;
          bool returnCatalog = connection.metadataSettings.ReturnCatalog;
          bool returnSchema = connection.metadataSettings.ReturnSchema;
          bool fullMetadata = HiveConnection.IndexOfIgnoreCase((string[])connection.GetDbOption(DbOptions.QueryFullMetadata), "Columns") > -1;

          if (upperCase || !returnCatalog || !returnSchema || fullMetadata) {
            int ordinal = 0;
            for (int index = 0; index < returnVal.Length; index++) {
              EvdeFen.Sql.ColumnInfo ii = returnVal[index];

              string tableCatalog = ii.GetCatalogName();
              string tableSchema = ii.GetSchemaName();
              string tableName = ii.GetTableName();
              string columnName = ii.GetColumnName();
              int columnOrdinal = ii.GetOrdinal();
              bool convert = false;

              if (!returnCatalog && tableCatalog != null) {
                tableCatalog = null;
                convert = true;
              }
              if (!returnSchema && tableSchema != null) {
                tableSchema = null;
                convert = true;
              }
              if (upperCase) {
                tableCatalog = ExpressionUtil.ToUpperOrNull(tableCatalog);
                tableSchema = ExpressionUtil.ToUpperOrNull(tableSchema);
                tableName = ExpressionUtil.ToUpperOrNull(tableName);
                columnName = ExpressionUtil.ToUpperOrNull(columnName);
                convert = true;
              }

              /* renumber ordinals per table when all metadata is fetched at once */
              if (fullMetadata) {
                // Example: rows a.x, a.y, b.z with ordinals 3, 4, 7 become 0, 1, 0. The previous
                // row has already been replaced in the array, so the comparison uses converted
                // names on both sides.
                if (index > 0) {
                  EvdeFen.Sql.ColumnInfo lastColumn = returnVal[index - 1];
                  if (!(ExpressionUtil.EqualsIgnoreCase(tableName, lastColumn.GetTableName()) && ExpressionUtil.EqualsIgnoreCase(tableSchema, lastColumn.GetSchemaName()) && ExpressionUtil.EqualsIgnoreCase(tableCatalog, lastColumn.GetCatalogName()))) {
                    ordinal = 0;
                  }
                }

                if (columnOrdinal != ordinal) {
                  columnOrdinal = ordinal;
                  convert = true;
                }
                ++ordinal;
              }

              if (convert) {
                // The table and column names are also used as their own aliases in the copy.
                returnVal[index] = EvdeFen.Sql.ColumnInfo.CreateFrom(ii, columnOrdinal, tableCatalog, tableSchema, tableName, tableName, columnName, columnName,
                                                 ii.GetDataType(), ii.GetBinaryDataType(), ii.GetColumnSize(), ii.GetPrecision(), ii.GetScale(),
                                                 ii.GetIsDbGenerated(), ii.GetIsOwnedByDB(), ii.GetIsHidden(), ii.GetIsNullable(),
                                                 ii.GetIsReadonly(), ii.GetIsKey(), ii.GetIsAutoIncrement(), ii.GetDescription(), ii.GetReference());
              }
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed column schema query: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed column schema query: [{0}],", new object[] { table == null ? "<NULL>" : table }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Same rewrite rules as for columns, without renumbering; copies keep type, hidden flag and
      /// description.
      /// </summary>
      public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedureName) {
        connection.LogMessage(ResourceText.Format("Executing procedure schema query: [{0}],", new object[] { procedureName == null ? "<NULL>" : procedureName }), 2);
        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.SpInfo[] returnVal = GetNext().GetProcedures(catalog, schema, procedureName);
          if (returnVal != null) {
            connection.metadataSettings.Load(connection);
            bool upperCase = connection.metadataSettings.UpperCaseIdentifiers;
            bool returnCatalog = connection.metadataSettings.ReturnCatalog;
            bool returnSchema = connection.metadataSettings.ReturnSchema;
            if (upperCase || !returnCatalog || !returnSchema) {
              int length = returnVal.Length;
              for (int index = 0; index < length; index++) {
                EvdeFen.Sql.SpInfo ii = returnVal[index];
                string tableCatalog = ii.GetCatalogName();
                string tableSchema = ii.GetSchemaName();
                string procedureName1 = ii.GetProcedureName();
                bool substitute = false;

                if (!returnCatalog && tableCatalog != null) {
                  tableCatalog = null;
                  substitute = true;
                }
                if (!returnSchema && tableSchema != null) {
                  tableSchema = null;
                  substitute = true;
                }
                if (upperCase) {
                  tableCatalog = ExpressionUtil.ToUpperOrNull(tableCatalog);
                  tableSchema = ExpressionUtil.ToUpperOrNull(tableSchema);
                  procedureName1 = ExpressionUtil.ToUpperOrNull(procedureName1);
                  substitute = true;
                }

                if (substitute) {
                  returnVal[index] = EvdeFen.Sql.SpInfo.CreateFrom(ii, tableCatalog, tableSchema,
                                                   procedureName1, ii.GetProcedureType(), ii.GetIsHidden(),
                                                   ii.GetDescription());
                }
              }
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed procedure schema query: [{0}],", new object[] { procedureName == null ? "<NULL>" : procedureName }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed procedure schema query: [{0}],", new object[] { procedureName == null ? "<NULL>" : procedureName }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Same rewrite rules, also upper-casing parameter names; ordinal, id and type details are
      /// copied unchanged.
      /// </summary>
      public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedureName) {
        connection.LogMessage(ResourceText.Format("Executing procedure parameters schema query: [{0}],", new object[] { procedureName == null ? "<NULL>" : procedureName }), 2);
        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.SpParameterInfo[] returnVal = GetNext().GetProcedureParameters(catalog, schema, procedureName);
          if (returnVal != null) {
            connection.metadataSettings.Load(connection);
            bool upperCase = connection.metadataSettings.UpperCaseIdentifiers;
            bool returnCatalog = connection.metadataSettings.ReturnCatalog;
            bool returnSchema = connection.metadataSettings.ReturnSchema;
            if (upperCase || !returnCatalog || !returnSchema) {
              for (int index = 0; index < returnVal.Length; index++) {
                EvdeFen.Sql.SpParameterInfo ii = returnVal[index];

                string tableCatalog = ii.GetCatalogName();
                string tableSchema = ii.GetSchemaName();
                string procedureName1 = ii.GetProcedureName();
                string columnName1 = ii.GetParameterName();
                bool substitute = false;

                if (!returnCatalog && tableCatalog != null) {
                  tableCatalog = null;
                  substitute = true;
                }
                if (!returnSchema && tableSchema != null) {
                  tableSchema = null;
                  substitute = true;
                }
                if (upperCase) {
                  tableCatalog = ExpressionUtil.ToUpperOrNull(tableCatalog);
                  tableSchema = ExpressionUtil.ToUpperOrNull(tableSchema);
                  procedureName1 = ExpressionUtil.ToUpperOrNull(procedureName1);
                  columnName1 = ExpressionUtil.ToUpperOrNull(columnName1);
                  substitute = true;
                }

                if (substitute) {
                  returnVal[index] = EvdeFen.Sql.SpParameterInfo.CreateFrom(ii, ii.GetOrdinal(), ii.GetId(), tableCatalog, tableSchema,
                                   procedureName1, columnName1, ii.GetParamType(), ii.GetDataType(),
                                   ii.GetColumnSize(), ii.GetPrecision(), ii.GetScale(), ii.GetIsNullable(),
                                   ii.GetIsRequired(), ii.GetDataTypeName(), ii.GetDescription());
                }
              }
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed procedure parameters schema query: [{0}].", new object[] { procedureName == null ? "<NULL>" : procedureName }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed procedure parameters schema query: [{0}].", new object[] { procedureName == null ? "<NULL>" : procedureName }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Same rewrite rules for index rows; the index name itself is never upper-cased.
      /// </summary>
      public override EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog, string schema, string tableName) {
        connection.LogMessage(ResourceText.Format("Executing indexes schema query: [{0}].", new object[] { tableName == null ? "<NULL>" : tableName }), 2);
        long exT = ArrayCopier.CurrentMillis();
        try {
          EvdeFen.Sql.IndexInfo[] returnVal = GetNext().GetIndexes(catalog, schema, tableName);
          if (returnVal != null) {
            connection.metadataSettings.Load(connection);
            bool upperCase = connection.metadataSettings.UpperCaseIdentifiers;
            bool returnCatalog = connection.metadataSettings.ReturnCatalog;
            bool returnSchema = connection.metadataSettings.ReturnSchema;
            if (upperCase || !returnCatalog || !returnSchema) {
              for (int index = 0; index < returnVal.Length; index++) {
                EvdeFen.Sql.IndexInfo ii = returnVal[index];

                string tableCatalog = ii.GetCatalogName();
                string tableSchema = ii.GetSchemaName();
                string tableName1 = ii.GetTableName();
                string columnName1 = ii.GetColumnName();
                bool substitute = false;

                if (!returnCatalog && tableCatalog != null) {
                  tableCatalog = null;
                  substitute = true;
                }
                if (!returnSchema && tableSchema != null) {
                  tableSchema = null;
                  substitute = true;
                }
                if (upperCase) {
                  tableCatalog = ExpressionUtil.ToUpperOrNull(tableCatalog);
                  tableSchema = ExpressionUtil.ToUpperOrNull(tableSchema);
                  tableName1 = ExpressionUtil.ToUpperOrNull(tableName1);
                  columnName1 = ExpressionUtil.ToUpperOrNull(columnName1);
                  substitute = true;
                }

                if (substitute) {
                  returnVal[index] = EvdeFen.Sql.IndexInfo.CreateFrom(ii, tableCatalog, tableSchema,
                                                         tableName1, ii.GetIndexName(), columnName1,
                                                         ii.GetIsUnique(), ii.GetIsprimary(), ii.GetType(),
                                                         ii.GetSortOrder(), ii.GetOrdinal());
                }
              }
            }
          }

          long exN = ArrayCopier.CurrentMillis();
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed indexes schema query: [{0}],", new object[] { tableName == null ? "<NULL>" : tableName }), " ",
                            ResourceText.Format("Success: {0} results ({1} ms).", new object[] { returnVal == null ? 0 : returnVal.Length, exN - exT }) }),
                            2);

          return returnVal;
        } catch (Exception e) {
          connection.LogMessage(ExpressionUtil.FormatStrings("{0}{1}{2}", new string[] {
                            ResourceText.Format("Executed indexes schema query: [{0}],", new object[] { tableName == null ? "<NULL>" : tableName }), " ",
                            ResourceText.Format("Error: {0}", new object[] { ExpressionUtil.GetMessage(e) }) }),
                            1);
          throw;
        }
      }

      /// <summary>
      /// Returns the tables or views, limited by the Tables/Views connection
      /// properties and normalized by the metadata settings.
      /// </summary>
      private EvdeFen.Sql.TableInfo[] GetTablesOrViews(string catalog, string schema, string table, TableKind tableKind) {
        // A non-empty Tables or Views property lists names to return: "*" includes everything the
        // source returns, and each other entry is added when its qualifier matches. Without "*"
        // the source is not queried at all. Names are then normalized by the metadata settings.
        bool queryNative = true;
        bool isTables = tableKind == TableKind.Table;
        connection.metadataSettings.Load(connection);
        MetadataSettings settings = connection.metadataSettings;
        TableInfoList listed = new TableInfoList();
        string filter = isTables ? settings.TablesFilter : settings.ViewsFilter;

        if (!ExpressionUtil.IsNullOrEmpty(filter)) {
          bool supportsCatalogs = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleCatalogs, false);
          bool supportsSchemas = SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(DbOptions.SupportsMultipleSchemas, false);
          string currentCatalog = connection.GetCatalogName();
          string currentSchema = connection.GetSchemaName();
          // With multi-level support, entries match the requested catalog or schema; otherwise
          // they match the current ones, since those are the only ones the source has.
          string matchCatalog = supportsCatalogs ? catalog : currentCatalog;
          string matchSchema = supportsSchemas ? schema : currentSchema;
          queryNative = false;

          string[] entries = ExpressionUtil.SplitTokens(filter, true, ',', true, true);
          foreach (string entry in entries) {
            /* "*" includes everything the source returns */
            if (entry.Equals("*")) {
              // "*" only turns the source query back on; other entries are still processed.
              queryNative = true;
            } else {
              EvdeFen.Sql.SqlTokenizer tokenizer = new EvdeFen.Sql.SqlTokenizer(entry);
              string[] segments = SqlTokenHelper.ParseQualifiedName(tokenizer);
              if ((segments[0] == null || ExpressionUtil.EqualsIgnoreCase(segments[0], matchCatalog)) &&
                  (segments[1] == null || ExpressionUtil.EqualsIgnoreCase(segments[1], matchSchema))) {
                /* use defaults for any segments null from parse */
                segments[0] = (segments[0] == null) ? currentCatalog : segments[0];
                // Unqualified parts take the current catalog and schema, and the table part is
                // upper-cased when UpperCaseIdentifiers is on, so listed entries look like source
                // rows.
                segments[1] = (segments[1] == null) ? currentSchema : segments[1];
                segments[2] = settings.UpperCaseIdentifiers ? ExpressionUtil.ToUpperOrNull(segments[2]) : segments[2];
                listed.Add(new EvdeFen.Sql.TableInfo(segments[0],
                                                   segments[1],
                                                   segments[2],
                                                   isTables ? "TABLE" : "VIEW",
                                                   null,
                                                   null,
                                                   false,
                                                   null));
              }
            }
          }
        }

        TableInfoList cols = new TableInfoList();
        if (queryNative) {
          if (isTables) {
            cols.AddRange(GetNext().GetTables(catalog, schema, table));
          } else {
            cols.AddRange(GetNext().GetViews(catalog, schema, table));
          }
        }
        // Listed entries are added only when the source result has no row with the same catalog,
        // schema and name, so source rows keep their details.
        using (NameEnumerator<EvdeFen.Sql.TableInfo> myEnumerator = listed.ToList().Enumerate()) {
          while (myEnumerator.MoveNext()) {
            EvdeFen.Sql.TableInfo tiTable = myEnumerator.Current;
            if (cols.FindIndex(tiTable.GetCatalogName(), tiTable.GetSchemaName(), tiTable.GetTableName()) < 0) {
              cols.Add(tiTable);
            }
          }
        }

        /* convert result */
        bool doConvert = settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema || settings.ReturnViewsAsTables;
        // Rows are rewritten only when one of the four settings asks for it; ReturnViewsAsTables
        // changes the type only on the view path.
        if (doConvert) {
          int numCols = cols.Count();
          for (int index = 0; index < numCols; ++index) {
            EvdeFen.Sql.TableInfo tiTable = cols.GetItem(index);
            string tableCatalog = tiTable.GetCatalogName();
            string tableSchema = tiTable.GetSchemaName();
            string tableName = tiTable.GetTableName();
            string tableType = tiTable.GetTableType();
            bool convert = false;

            if (!settings.ReturnCatalog && tableCatalog != null) {
              tableCatalog = null;
              convert = true;
            }
            if (!settings.ReturnSchema && tableSchema != null) {
              tableSchema = null;
              convert = true;
            }
            if (settings.UpperCaseIdentifiers) {
              tableCatalog = ExpressionUtil.ToUpperOrNull(tableCatalog);
              tableSchema = ExpressionUtil.ToUpperOrNull(tableSchema);
              tableName = ExpressionUtil.ToUpperOrNull(tableName);
              convert = true;
            }
            if (settings.ReturnViewsAsTables && tableKind == TableKind.View && !ExpressionUtil.EqualsIgnoreCase(tableType, "TABLE")) {
              tableType = "TABLE";
              convert = true;
            }
            if (convert) {
              EvdeFen.Sql.TableInfo ri = EvdeFen.Sql.TableInfo.CreateFrom(tiTable, tableCatalog, tableSchema, tableName, tableType,
                                           tiTable.GetProperties(), tiTable.GetRemark(), tiTable.GetIsHidden());
              cols.SetItem(index, ri);
            }
          }
        }

        // With ReturnViewsAsTables, a table request also appends the converted views. The
        // recursive call uses the view path, so it does not recurse again.
        if (settings.ReturnViewsAsTables && tableKind == TableKind.Table) {
          cols.AddRange(GetTablesOrViews(catalog, schema, table, TableKind.View));
        }

        return cols.ToArray();
      }
    }

    /// <summary>
    /// Metadata-related connection settings, read lazily from the connection properties.
    /// </summary>
    internal sealed class MetadataSettings {
      /// <summary>
      /// Nullable fields stay null when the property is missing or cannot be parsed, so each getter
      /// can apply its own default.
      /// </summary>
      public int? DefaultColumnSize;
      public int? DefaultDecimalPrecision;
      public int? DefaultDecimalScale;
      public int? BooleanColumnSize;
      public string LogFilePath;
      public int? Verbosity;
      public int? MaxPrecision;
      public int? MaxKeyColumnSize;
      public bool? OfflineSetting;
      public bool? OfflineOverride;
      public bool ReturnCatalog;
      public bool ReturnSchema;
      public bool ReturnViewsAsTables;
      public string TablesFilter;
      public string ViewsFilter;
      public bool UpperCaseIdentifiers;
      /// <summary>
      /// Set by Load and cleared by Reset; while it is set, Load does not read the properties
      /// again.
      /// </summary>
      private bool loaded;

      public MetadataSettings() {
        loaded = false;
      }

      /// <summary>
      /// Reads every setting once and caches it until Reset. Callers call Load before each use, so
      /// a property stored since the last load is picked up the next time.
      /// </summary>
      public void Load(HiveConnection connection) {
        if (!loaded) {
          DefaultColumnSize = ReadInt(connection, "defaultcolumnsize");
          DefaultDecimalPrecision = ReadInt(connection, "defaultdecimalprecision");
          DefaultDecimalScale = ReadInt(connection, "defaultdecimalscale");
          BooleanColumnSize = ReadInt(connection, "booleancolumnsize");
          LogFilePath = ResolveLogFile(connection);
          Verbosity = ReadInt(connection, "Verbosity");
          MaxPrecision = ReadInt(connection, "maxprecision");
          MaxKeyColumnSize = ReadInt(connection, "MaxKeyColumnSize");
          OfflineSetting = ReadBool(connection, "offline");
          OfflineOverride = ReadBool(connection, HiveConnectionKeys.OfflineOverrideKey);
          ReturnCatalog = connection.GetBooleanProperty("ReturnCatalog", true);
          ReturnSchema = connection.GetBooleanProperty("ReturnSchema", true);
          ReturnViewsAsTables = connection.GetBooleanProperty("ReturnViewsAsTables", false);
          TablesFilter = connection.GetConnectionProperty("Tables");
          ViewsFilter = connection.GetConnectionProperty("Views");
          UpperCaseIdentifiers = connection.GetBooleanProperty("UpperCaseIdentifiers", false);
          loaded = true;
        }
      }

      /// <summary>
      /// Called from StoreConnectionProperty and LoadDynamicProperties so that the next Load sees
      /// changed properties.
      /// </summary>
      public void Reset() {
        loaded = false;
      }

      /// <summary>
      /// A relative path with no "://" is joined to the working directory (the location or the
      /// current directory); paths with a scheme, such as the sink path, are left as they are, and
      /// join errors keep the original path.
      /// </summary>
      private string ResolveLogFile(HiveConnection connection) {
        string path = connection.GetConnectionProperty("Logfile");
        if (path != null && path.Length > 0) {
          if (!ExpressionUtil.IsRooted(path) && path.IndexOf("://") < 0) {
            try {
              path = ExpressionUtil.Combine(connection.GetWorkingDirectory(), path);
            } catch (Exception) {
            }
          }
        }
        return path;
      }

      /// <summary>
      /// A missing or empty property, or a value that makes the conversion throw, gives null rather
      /// than a default.
      /// </summary>
      private int? ReadInt(HiveConnection connection, string name) {
        string value = connection.GetConnectionProperty(name);
        if (!ExpressionUtil.IsNullOrEmpty(value)) {
          try {
            return ExpressionUtil.ToInt32(value, 0);
          } catch (Exception) {
          }
        }
        return null;
      }

      /// <summary>
      /// Same rules as ReadInt for booleans.
      /// </summary>
      private bool? ReadBool(HiveConnection connection, string name) {
        string value = connection.GetConnectionProperty(name);
        if (!ExpressionUtil.IsNullOrEmpty(value)) {
          try {
            return ExpressionUtil.ToBoolean(value, false);
          } catch (Exception) {
          }
        }
        return null;
      }
    }

    /// <summary>
    /// Optional provider extensions created from the configured types.
    /// </summary>
    internal sealed class ProviderExtensions {
      /// <summary>
      /// Created by InitializeExtensions; when present it answers every GetDbOption lookup in place
      /// of the registry.
      /// </summary>
      public EvdeFen.Sql.IProviderOptionsExtension providerOptionsExtension;
      /// <summary>
      /// Returned by GetDataTypeExtension; null when no type is configured or its creation failed.
      /// </summary>
      public EvdeFen.Sql.IDataTypeExtension dataTypeExtension;
      /// <summary>
      /// Returned by GetFunctionResolverExtension and given the connection when it supports
      /// ISupportConnection.
      /// </summary>
      public EvdeFen.Sql.IFunctionResolver functionResolver;

      public ProviderExtensions() {
      }
    }
  }
}
