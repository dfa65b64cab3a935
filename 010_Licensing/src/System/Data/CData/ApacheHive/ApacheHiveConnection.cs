/*
 * Provides an ADO.NET connection to Hive that settles its licence status when it is constructed
 * and builds its native connection only when first needed. The constructor tries three licence
 * paths in order: an accepted OEMKey entry in the connection string, then an explicit key
 * argument, and finally the component-model LicenseManager, which calls
 * ApacheHiveConnectionExtraValues.GetLicense. The connection string is parsed on demand into a
 * builder, reusing the pool manager's cached settings when they exist. InitializeProperties copies
 * the builder's values into the shared properties map before a NativeConnection is created and
 * given those properties. Open, Close, transactions and schema queries go through ConnectionBase
 * and the native connection, and unexpected exceptions are wrapped by ExceptionFactory;
 * SchemaDefinitionAdapter lets a user-supplied ISchemaDefinition serve as the native connection's
 * command options.
 */
using System;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Collections;
using System.Collections.Generic;
using System.Transactions;
using System.ComponentModel;
using System.ComponentModel.Design;
using Licensing;
namespace System.Data.CData.ApacheHive {
  /// <summary>
  /// The LicenseProvider attribute makes every LicenseManager.Validate call for this type go
  /// through ApacheHiveConnectionExtraValues.GetLicense; the designer and toolbox types are named
  /// by string, so they are resolved only when a designer asks for them.
  /// </summary>
  [Designer("System.Data.CData.ApacheHive.ApacheHiveConnectionDesigner, System.Data.CData.ApacheHive.Designer, Version=19.0.0.40, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf"), ToolboxItem("System.Data.CData.ApacheHive.ApacheHiveConnectionToolboxItem, System.Data.CData.ApacheHive.Designer, Version=19.0.0.40, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf"), LicenseProvider(typeof(ApacheHiveConnectionExtraValues))]
  public class ApacheHiveConnection : ConnectionBase, IDbConnection, IDisposable, ICloneable {
    /// <summary>
    /// Key held by this instance: it comes from the constructor argument, the RuntimeLicense
    /// setter, the RuntimeLicense getter's lookup, or the connection string's RTK value copied in
    /// CheckTrialLimits; null means none has been obtained.
    /// </summary>
    private string rtk;
    /// <summary>
    /// Assigned only in the design-time branch of the constructor; the runtime branch discards the
    /// result of Validate.
    /// </summary>
    private License license = null;
    /// <summary>
    /// Passed to both LockContext and UnlockContext, because LicenseManager only unlocks its
    /// context for the same object that locked it.
    /// </summary>
    private static readonly object licenseManagerLock = new object();
    [Description("Information about the component. Click to visit the product web page.")]
    [DefaultValue("CData ADO.NET Provider for Apache Hive 2019 - www.provider.example")]
    [ParenthesizePropertyName(true)]
    [Editor(typeof(AboutApacheHiveConnectionTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    public string About { get { return "CData ADO.NET Provider for Apache Hive 2019 [Build 7118]"; } set { } }
    /// <summary>
    /// Runs once, before the first instance is created or any static member is used, so every
    /// constructor path already sees the language setting.
    /// </summary>
    static ApacheHiveConnection() { LocaleSettings.SetLanguage("en"); }
    #region ctor
    /// <summary>
    /// An empty string fails the IsNullOrEmpty test, so no OEMKey scan happens, and with no key
    /// argument the licence is settled by LicenseManager.
    /// </summary>
    public ApacheHiveConnection() : this("") {}
    ~ApacheHiveConnection() {  }

    /// <summary>
    /// Reading settings.ConnectionString throws NullReferenceException when settings is null; only
    /// the string is kept, not the builder instance.
    /// </summary>
    public ApacheHiveConnection(ApacheHiveConnectionStringBuilder settings)
      : this(settings.ConnectionString, null) {}
    public ApacheHiveConnection(ApacheHiveConnectionStringBuilder settings, String rtk)
      : this(settings.ConnectionString, rtk) {}
    public ApacheHiveConnection(string connectionString)
      : this(connectionString, null) {}

    /// <summary>
    /// Cache for the parsed builder, filled by the ConnString getter; CheckTrialLimits reads this
    /// field directly, so ConnString must have been evaluated before that call.
    /// </summary>
    internal ApacheHiveConnectionStringBuilder connString = null;
    /// <summary>
    /// Becomes true once licensing has been handled: an accepted OEMKey, a key passed to the
    /// constructor, or a completed CheckTrialLimits; after that CheckTrialLimits does nothing.
    /// </summary>
    private bool rtk_pass = false;
    /// <summary>
    /// Stays -1 until a licence call writes it through ref; CheckTrialLimits then tests whether it
    /// lies between 1 and 30.
    /// </summary>
    private int daysLeft = -1;
    /// <summary>
    /// The three licence paths are tried in order and each successful one returns early, so at most
    /// one of them decides the outcome; the raw string is stored first, so every path leaves it in
    /// place.
    /// </summary>
    public ApacheHiveConnection(string connectionString, string rtk) {
      _connectionString = connectionString;

      // Any exception from the parser or the caller check is swallowed, so a malformed connection
      // string falls through to the other licence paths instead of making construction fail.
      try {
        // The culture-aware substring test skips parsing when "OEMKey" appears nowhere; the parser
        // then needs an exact key match, so the text appearing only inside another value gets
        // parsed but counts for nothing.
        if (!ExpressionUtil.IsNullOrEmpty(connectionString) && connectionString.IndexOf("OEMKey", StringComparison.CurrentCultureIgnoreCase) > -1) {
          ConnectionStringParser parser = new ConnectionStringParser(connectionString);
          ConnectionStringPair property;
          while ((property = parser.Read()) != null) {
            // Only the first OEMKey pair is looked at: the break after it applies whether the
            // value was null, rejected or accepted, and only acceptance skips the remaining paths.
            if (ExpressionUtil.EqualsIgnoreCase("OEMKey", property.Key)) {
              String token = property.Value;
              if (token != null) {
                if (LicenseManager2.IsAllowedCaller(token)) {
                  rtk_pass = true;
                  return;
                }
              }
              break;
            }
          }
        }
      } catch (Exception) { }

      // Any non-null key, even an empty one, is activated and marks the instance as passed without
      // consulting LicenseManager; the value 15 is the one given to every licence call in this
      // class, while GetLicense uses 1.
      if (rtk != null) {
        this.rtk = rtk;
        LicenseManager2.ActivateWithKey(15, typeof(ApacheHiveConnection), rtk, ref daysLeft);
        rtk_pass = true;
        return;
      }

      // At runtime the current context is swapped for a LicenseResolver while Validate runs and is
      // restored in finally; the lock on typeof(LicenseManager) serialises these swaps across
      // instances, and any exception from Validate is ignored, so construction continues.
      if (LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
        lock (typeof(LicenseManager)){
          LicenseContext currentContext = LicenseManager.CurrentContext;
          try {
            LicenseManager.CurrentContext = new LicenseResolver();
            LicenseManager.LockContext(licenseManagerLock);
            LicenseManager.Validate(typeof(ApacheHiveConnection), this);
          } catch (Exception) {
          } finally {
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = currentContext;
          }
        }
      } else {
        // Outside runtime mode, LicenseManager.Validate throws LicenseException when no licence
        // can be granted, so in that mode a refused licence makes the constructor throw.
        license = LicenseManager.Validate(typeof(ApacheHiveConnection), this);
      }
    }
    #endregion

    #region Properties
    /// <summary>
    /// Adding only stores the handler; removing the last handler also clears the native
    /// connection's sink, but only if that connection already exists.
    /// </summary>
    public event ConnectionBase.LogEventHandler Log { add { log += value; } remove { log -= value; if (log == null && netConnection != null) netConnection.SetLogSink(null); } }
    /// <summary>
    /// Delegate.Combine and Delegate.Remove leave the field unchanged when a handler that was never
    /// added is removed, and set it to null when the last one is removed.
    /// </summary>
    public event SyncTransformEventHandler SyncTransformSchema { add { syncSchemaTransform = (SyncTransformEventHandler)Delegate.Combine(syncSchemaTransform, value); } remove { syncSchemaTransform = (SyncTransformEventHandler)Delegate.Remove(syncSchemaTransform, value); } }
    public event SyncTransformEventHandler SyncTransformRow { add { syncRowTransform = (SyncTransformEventHandler)Delegate.Combine(syncRowTransform, value); } remove { syncRowTransform = (SyncTransformEventHandler)Delegate.Remove(syncRowTransform, value); } }

    /// <summary>
    /// Runtime license key (derived automatically from the development license).
    /// </summary>
    [Description("Runtime license key (derived automatically from the development license).")]
    [Category("ApacheHive")]
    [Browsable(false)]
    [DefaultValue("")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public string RuntimeLicense {
      // A non-empty stored key is returned as is; otherwise a status text is requested, cached in
      // rtk and returned, or "" if the call fails or yields null. The local daysLeft hides the
      // field, so this getter never changes the instance's day count.
      get {
        if (rtk != null && rtk.Length > 0) return rtk;
        int daysLeft = 0;
        try {
          rtk = LicenseManager2.GetLicenseStatusText(15, typeof(ApacheHiveConnection), ref daysLeft);
        } catch (Exception) { }
        return rtk != null ? rtk : "";
      }
      // A null or empty value is ignored, so it cannot clear the key; "-" is the only way to clear
      // it. For example, setting "-" first stores "-" at the next line and then resets rtk to
      // null.
      set {
        if (value != null && value.Length > 0) {
          rtk = value;
        }
        if (value == "-") {
          rtk = null;
        }
      }
    }

    /// <summary>
    /// Returns if the runtime key is applicable to this connector.
    /// </summary>
    public bool CheckRuntimeLicense {
      // True only when CheckKeyString returns 0 for the stored key; any other result, including
      // one for a null key, gives false.
      get {
        int rv = LicenseManager2.CheckKeyString(15, rtk);
        if (rv == 0)
          return true;
        return false;
      }
    }

    /// <summary>
    /// On first access, builder settings cached by the pool manager are preferred, so pooled
    /// connections with the same string share one builder instance; the cast assumes the pool
    /// stored an ApacheHiveConnectionStringBuilder. The result stays cached in connString from then
    /// on.
    /// </summary>
    internal override DbConnectionStringBuilder ConnString {
      get {
        if (connString != null)
          return connString;

        // Parse
        ConnectionInfo info = ConnectionPoolManager.GetInstance().GetConnectionInfo(_connectionString);
        if (info != null && info.Settings != null) {
          this.connString = (ApacheHiveConnectionStringBuilder)info.Settings;
          return this.connString;
        }

        this.connString = new ApacheHiveConnectionStringBuilder(_connectionString);
        return this.connString;
      }
    }

    /// <summary>
    /// The getter returns the builder's rendering of the string, which can differ in form from the
    /// text originally supplied.
    /// </summary>
    public override string ConnectionString {
      get {
        return ((ApacheHiveConnectionStringBuilder)ConnString).ConnectionString;
      }
      // Destroy runs before the new string is stored, so any teardown it performs happens while
      // the old string is still current.
      set {
        Destroy();
        _connectionString = value;
      }
    }

    /// <summary>
    /// Creates the native connection on first use; members that read netConnection directly, such
    /// as State, never trigger this creation.
    /// </summary>
    internal override HiveConnection DataConnection {
      get {
        if (netConnection == null) Initialize();
        return netConnection;
      }
    }

    /// <summary>
    /// Reading this goes through DataConnection, so it creates and initialises the native
    /// connection if none exists.
    /// </summary>
    public override int ConnectionTimeout { get { return DataConnection.GetTimeout(); } }

    /// <summary>
    /// An empty or null catalog name from the native connection is reported as null.
    /// </summary>
    public override string Database { get { string d = DataConnection.GetCatalogName(); return (ExpressionUtil.IsNullOrEmpty(d)) ? null : d; } }

    public override string DataSource { get { return ProviderInfo.ProductTitle; } }

    protected override DbProviderFactory DbProviderFactory { get { return ProviderFactory; } }

    public ApacheHiveProviderFactory ProviderFactory { get { return ApacheHiveProviderFactory.Instance; } }

    public override string ServerVersion { get { return "19.0.7118.0"; } }

    /// <summary>
    /// Only Closed and Open are ever reported: a missing native connection counts as Closed.
    /// </summary>
    public override ConnectionState State { get { return (netConnection == null || !netConnection.IsConnected()) ? ConnectionState.Closed : ConnectionState.Open; } }

    #endregion

    /// <summary>
    /// Sends the base-class DbConnection.BeginTransaction to the typed overload below.
    /// </summary>
    protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { return BeginTransaction(isolationLevel); }

    #region Methods
    /// <summary>
    /// Registers a user defined function.
    /// </summary>
    /// <param name="function">The function to add.</param>
    public static void RegisterFunction(global::CData.Sql.IFunction function) { FunctionRegistry.Register(function); }

    /// <summary>
    /// When the dialect's SupportTransaction option is false (or absent, since it defaults to
    /// false), a transaction object is returned without opening anything. Otherwise the connection
    /// is opened if needed, the enum value is passed as an int isolation level, and any failure is
    /// rethrown through ExceptionFactory.
    /// </summary>
    public new ApacheHiveTransaction BeginTransaction(IsolationLevel isolationLevel) {
      if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(global::CData.Sql.DbOptions.SupportTransaction, false)) {
        try {
          if (State != ConnectionState.Open) Open();
          netConnection.SetIsolation((int)isolationLevel);
          netConnection.StartTransaction();
        } catch (Exception e) {
          throw ExceptionFactory.Create(e);
        }
        return new ApacheHiveTransaction(this, isolationLevel);
      } else {
        return new ApacheHiveTransaction(this);
      }
    }

    public override void EnlistTransaction(Transaction transaction) {  }

    public override void ChangeDatabase(String databaseName) { }

    /// <summary>
    /// The state is captured before base.Close, so StateChange is raised only on an actual change;
    /// closing a connection that is already closed raises nothing. Exceptions, including those from
    /// StateChange handlers, are wrapped.
    /// </summary>
    public override void Close() {
      try {
        ConnectionState state = State;
        base.Close();
        if (state != State) {
          OnStateChange(new StateChangeEventArgs(state, State));
        }
      } catch (Exception e) {
        throw ExceptionFactory.Create(e);
      }
    }

    /// <summary>
    /// Commands are created with empty text and bound to this connection.
    /// </summary>
    protected override DbCommand CreateDbCommand() { DbCommand dbCommand = new ApacheHiveCommand("", this); return dbCommand; }
    public new ApacheHiveCommand CreateCommand() { return new ApacheHiveCommand("", this); }

    /// <summary>
    /// Does nothing when already open. Properties are filled from the builder only when the pool
    /// has no entry for this string; ArgumentException and DbException propagate unchanged, and
    /// everything else is wrapped.
    /// </summary>
    public override void Open() {
      if (State != ConnectionState.Open) {
        try {
          ConnectionInfo settings = ConnectionPoolManager.GetInstance().GetConnectionInfo(_connectionString);
          if (settings == null) InitializeProperties();
          ConnectionState previousState = State;
          base.Open();
          if (previousState != State) {
            OnStateChange(new StateChangeEventArgs(previousState, State));
          }
        } catch (ArgumentException ) {
          throw;
        } catch (DbException ) {
          throw;
        } catch (Exception e) {
          throw ExceptionFactory.Create(e);
        }
      }
    }

    /// <summary>
    /// The properties must be filled before AttachProperties; each call replaces the netConnection
    /// reference with a new NativeConnection.
    /// </summary>
    internal void Initialize() {
      InitializeProperties();
      netConnection = new NativeConnection(ProviderInfo.FrameworkLabel);
      netConnection.AttachProperties(properties);
    }

    /// <summary>
    /// Requires connString and netConnection to be set, and runs its body at most once per
    /// instance. For a trusted caller, a daysLeft of 12 sets retryCount to 50, while 0, -1 or 45
    /// read TrialVersionRowsLimit with the current retryCount as the default. Otherwise a key is
    /// activated unless an OEMKey property is present and accepted.
    /// </summary>
    internal void CheckTrialLimits() {
      if (!rtk_pass) {
        // The RTK value from the connection string is used only when no key was stored earlier.
        if (!string.IsNullOrEmpty(connString.RTK) && string.IsNullOrEmpty(rtk)) {
          rtk = connString.RTK;
        }
        if (LicenseChecker.IsCallerTrusted()) {
          LicenseChecker.CheckLicenseString(15, typeof(ApacheHiveConnection), rtk, ref daysLeft);
          if (daysLeft > 0 && daysLeft <= 30) {
            netConnection.retryCount = 50;
          } else {
          netConnection.retryCount = netConnection.GetIntegerProperty("TrialVersionRowsLimit", netConnection.retryCount);
          }
        } else {
          String OEMKey = netConnection.GetConnectionProperty("OEMKey");
          if (!ExpressionUtil.IsNullOrEmpty(OEMKey)) {
            if (!LicenseManager2.IsAllowedCaller(OEMKey)) {
              LicenseManager2.ActivateWithKey(15, typeof(ApacheHiveConnection), rtk, ref daysLeft);
            }
          } else {
            LicenseManager2.ActivateWithKey(15, typeof(ApacheHiveConnection), rtk, ref daysLeft);
          }
        }
        rtk_pass = true;
      }
    }

    public System.Collections.Hashtable GetLastResult() {
      return GetLastResultPlus();
    }

    public void TestConnection() {
      TestConnectionCore();
    }

    /// <summary>
    /// The name is normalised the same way InitializeProperties normalises its keys, and that
    /// method skips keys already present, so a value set here before initialisation wins over the
    /// connection string's value.
    /// </summary>
    public void SetConnectionProperty(String name, Object value) {
      properties.Add(ExpressionUtil.ToCorePropertyName(name), value);
    }

    /// <summary>
    /// With no argument, the result is the list of metadata collections.
    /// </summary>
    public override DataTable GetSchema() {
      return GetSchema(SchemaCollections.MetaDataCollections);
    }

    public override DataTable GetSchema(String collection) {
      return GetSchema(collection, null);
    }

    /// <summary>
    /// DbException passes through unchanged; any other exception is wrapped by ExceptionFactory.
    /// </summary>
    public override DataTable GetSchema(String collection, String[] restrictions) {
      try {
        return GetSchemaInternal(collection, restrictions);
      } catch (DbException ) {
        throw;
      } catch (Exception e) {
        throw ExceptionFactory.Create(e);
      }
    }

    /// <summary>
    /// Does nothing when SupportTransaction is off; otherwise it requires an open connection. The
    /// code 201 exception raised inside the try is itself caught and passed through
    /// ExceptionFactory.Create(e) again.
    /// </summary>
    public virtual void CommitTransaction() {
      if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(global::CData.Sql.DbOptions.SupportTransaction, false)) {
        try {
          if (State != ConnectionState.Open)
            throw ExceptionFactory.Create(201);
          netConnection.CommitWork();
        } catch (Exception e) {
          throw ExceptionFactory.Create(e);
        }
      }
    }

    /// <summary>
    /// Follows the same rules as CommitTransaction: it does nothing without transaction support and
    /// raises code 201, wrapped again, when the connection is not open.
    /// </summary>
    public virtual void RollbackTransaction() {
      if (SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(global::CData.Sql.DbOptions.SupportTransaction, false)) {
        try {
          if (State != ConnectionState.Open)
            throw ExceptionFactory.Create(201);
          netConnection.RollbackWork();
        } catch (Exception e) {
          throw ExceptionFactory.Create(e);
        }
      }
    }

    /// <summary>
    /// The configuration text is parsed by ConfigParser and its result is handed to
    /// ConfigurationTest, whose string is returned.
    /// </summary>
    public string Config(string config) {
      return ConfigurationTest(new ConfigParser(config));
    }

    /// <summary>
    /// A null connection is ignored; the pool is looked up by the raw string originally supplied,
    /// not by the builder's rendering of it.
    /// </summary>
    public static void ClearPool(ApacheHiveConnection connection) {
      if (connection != null)
        ConnectionPoolManager.GetInstance().ClearPool(connection._connectionString);
    }

    public static void ClearAllPools() {
      ConnectionPoolManager.GetInstance().ClearAll();
    }
    #endregion

    #region ICloneable
    /// <summary>
    /// The clone receives the builder's rendering of the string and the stored key; a non-null key
    /// sends the clone down the explicit-key path, while a null one repeats the LicenseManager
    /// check.
    /// </summary>
    public object Clone() { return new ApacheHiveConnection(ConnectionString, rtk); }
    #endregion

    /// <summary>
    /// Sets the schema definition for this connection.  This class allows the user to define any object that may be treated as a table.
    /// </summary>
    public void SetSchemaDefinition(ISchemaDefinition schemaDefinition) {
      // Uses netConnection directly, so the native connection must already exist; passing null
      // clears the command options.
      if (schemaDefinition == null)
        netConnection.SetCommandOptions(null);
      else
        netConnection.SetCommandOptions(new SchemaDefinitionAdapter(schemaDefinition));
    }

    // Helper
    private void InitializeProperties() {
      // Each builder value is copied as a string only when its normalised key is absent, so
      // repeated calls, or values set earlier through SetConnectionProperty, are not overwritten.
      ApacheHiveConnectionStringBuilder builder = (ApacheHiveConnectionStringBuilder)ConnString;
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("AuthScheme")))
        properties.Add(ExpressionUtil.ToCorePropertyName("AuthScheme"), builder.AuthScheme.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("AutoCache")))
        properties.Add(ExpressionUtil.ToCorePropertyName("AutoCache"), builder.AutoCache.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("CacheConnection")))
        properties.Add(ExpressionUtil.ToCorePropertyName("CacheConnection"), builder.CacheConnection.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("CacheLocation")))
        properties.Add(ExpressionUtil.ToCorePropertyName("CacheLocation"), builder.CacheLocation.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("CacheMetadata")))
        properties.Add(ExpressionUtil.ToCorePropertyName("CacheMetadata"), builder.CacheMetadata.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("CacheProvider")))
        properties.Add(ExpressionUtil.ToCorePropertyName("CacheProvider"), builder.CacheProvider.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("CacheTolerance")))
        properties.Add(ExpressionUtil.ToCorePropertyName("CacheTolerance"), builder.CacheTolerance.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ConnectionLifeTime")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ConnectionLifeTime"), builder.ConnectionLifeTime.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Database")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Database"), builder.Database.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FailoverHosts")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FailoverHosts"), builder.FailoverHosts.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FirewallPassword")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FirewallPassword"), builder.FirewallPassword.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FirewallPort")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FirewallPort"), builder.FirewallPort.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FirewallServer")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FirewallServer"), builder.FirewallServer.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FirewallType")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FirewallType"), builder.FirewallType.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("FirewallUser")))
        properties.Add(ExpressionUtil.ToCorePropertyName("FirewallUser"), builder.FirewallUser.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("HTTPPath")))
        properties.Add(ExpressionUtil.ToCorePropertyName("HTTPPath"), builder.HTTPPath.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("KerberosKDC")))
        properties.Add(ExpressionUtil.ToCorePropertyName("KerberosKDC"), builder.KerberosKDC.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("KerberosKeytabFile")))
        properties.Add(ExpressionUtil.ToCorePropertyName("KerberosKeytabFile"), builder.KerberosKeytabFile.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("KerberosRealm")))
        properties.Add(ExpressionUtil.ToCorePropertyName("KerberosRealm"), builder.KerberosRealm.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("KerberosSPN")))
        properties.Add(ExpressionUtil.ToCorePropertyName("KerberosSPN"), builder.KerberosSPN.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Location")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Location"), builder.Location.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Logfile")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Logfile"), builder.Logfile.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("MaxLogFileSize")))
        properties.Add(ExpressionUtil.ToCorePropertyName("MaxLogFileSize"), builder.MaxLogFileSize.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("MaxRows")))
        properties.Add(ExpressionUtil.ToCorePropertyName("MaxRows"), builder.MaxRows.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Offline")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Offline"), builder.Offline.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Other")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Other"), builder.Other.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PageSize")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PageSize"), builder.PageSize.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Password")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Password"), builder.Password.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PoolIdleTimeout")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PoolIdleTimeout"), builder.PoolIdleTimeout.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PoolMaxSize")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PoolMaxSize"), builder.PoolMaxSize.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PoolMinSize")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PoolMinSize"), builder.PoolMinSize.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PoolWaitTime")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PoolWaitTime"), builder.PoolWaitTime.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Port")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Port"), builder.Port.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProtocolVersion")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProtocolVersion"), builder.ProtocolVersion.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyAuthScheme")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyAuthScheme"), builder.ProxyAuthScheme.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyAutoDetect")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyAutoDetect"), builder.ProxyAutoDetect.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyExceptions")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyExceptions"), builder.ProxyExceptions.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyPassword")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyPassword"), builder.ProxyPassword.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyPort")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyPort"), builder.ProxyPort.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyServer")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyServer"), builder.ProxyServer.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxySSLType")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxySSLType"), builder.ProxySSLType.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ProxyUser")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ProxyUser"), builder.ProxyUser.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("PseudoColumns")))
        properties.Add(ExpressionUtil.ToCorePropertyName("PseudoColumns"), builder.PseudoColumns.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("QueryPassthrough")))
        properties.Add(ExpressionUtil.ToCorePropertyName("QueryPassthrough"), builder.QueryPassthrough.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Readonly")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Readonly"), builder.Readonly.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("RTK")))
        properties.Add(ExpressionUtil.ToCorePropertyName("RTK"), builder.RTK.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Server")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Server"), builder.Server.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ServerConfigurations")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ServerConfigurations"), builder.ServerConfigurations.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("SSLServerCert")))
        properties.Add(ExpressionUtil.ToCorePropertyName("SSLServerCert"), builder.SSLServerCert.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("SupportEnhancedSQL")))
        properties.Add(ExpressionUtil.ToCorePropertyName("SupportEnhancedSQL"), builder.SupportEnhancedSQL.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Tables")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Tables"), builder.Tables.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Timeout")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Timeout"), builder.Timeout.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("TransportMode")))
        properties.Add(ExpressionUtil.ToCorePropertyName("TransportMode"), builder.TransportMode.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("UseConnectionPooling")))
        properties.Add(ExpressionUtil.ToCorePropertyName("UseConnectionPooling"), builder.UseConnectionPooling.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("User")))
        properties.Add(ExpressionUtil.ToCorePropertyName("User"), builder.User.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("UseShowDatabasesQuery")))
        properties.Add(ExpressionUtil.ToCorePropertyName("UseShowDatabasesQuery"), builder.UseShowDatabasesQuery.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("UseShowTablesQuery")))
        properties.Add(ExpressionUtil.ToCorePropertyName("UseShowTablesQuery"), builder.UseShowTablesQuery.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("UseSSL")))
        properties.Add(ExpressionUtil.ToCorePropertyName("UseSSL"), builder.UseSSL.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("UseZookeeperDiscovery")))
        properties.Add(ExpressionUtil.ToCorePropertyName("UseZookeeperDiscovery"), builder.UseZookeeperDiscovery.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Verbosity")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Verbosity"), builder.Verbosity.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("Views")))
        properties.Add(ExpressionUtil.ToCorePropertyName("Views"), builder.Views.ToString());
      if (!properties.ContainsKey(ExpressionUtil.ToCorePropertyName("ZookeeperNamespace")))
        properties.Add(ExpressionUtil.ToCorePropertyName("ZookeeperNamespace"), builder.ZookeeperNamespace.ToString());
      // Unlike the documented properties above, these entries are added without a ContainsKey
      // check, after their keys are normalised.
      foreach (KeyValuePair<String,String> pair in builder.UndocumentedProperties) {
        properties.Add(ExpressionUtil.ToCorePropertyName(pair.Key), pair.Value);
      }
    }
  }

  /// <summary>
  /// Returns null only when the context is null. In runtime mode a saved key wins: it is wrapped in
  /// a licence and also stored on the instance. Otherwise a key is looked up and, when found, saved
  /// into the context, and an empty EmbeddedLicense is returned.
  /// </summary>
  sealed class ApacheHiveConnectionExtraValues : LicenseProvider {
    public override License GetLicense(LicenseContext context, Type type, Object instance, bool allowExceptions) {
      int daysLeft = 0;
      EmbeddedLicense id = null;
      if (context == null) {
        return null;
      }
      if (context.UsageMode == LicenseUsageMode.Runtime) {
        String key = context.GetSavedLicenseKey(type, null);
        if (key != null) {
          // The bytes use the Encoding.Default code page, with a NUL character appended after the
          // key; the cast assumes the instance being licensed is an ApacheHiveConnection.
          id = new EmbeddedLicense(Encoding.Default.GetBytes(key + '\0'));
          ((ApacheHiveConnection)instance).RuntimeLicense = key;
        }
        if (id != null) {
          return id;
        }
      }
      // This test is always true when reached, because the only assignment to id leads to the
      // early return above.
      if (id == null) {
        String key = null;
        try {
          // The caller check decides which lookup runs; an exception from either one is swallowed
          // and leaves key null, so nothing is saved.
          if (LicenseChecker.IsCallerTrusted()) {
            key = LicenseChecker.GetLicenseText(1, type, ref daysLeft);
          } else {
            key = LicenseManager2.GetLicenseStatusText(1, type, ref daysLeft);
          }
        } catch (Exception) { }
        if (key != null) {
          // A key saved in the context can later be returned by GetSavedLicenseKey, which the
          // runtime branch above reads.
          context.SetSavedLicenseKey(type, key);
        }
      }
      return new EmbeddedLicense(null);
    }
  }

  /// <summary>
  /// Editor class for the About property.
  /// </summary>
  [System.Runtime.InteropServices.ComVisible(false)]
  public class AboutApacheHiveConnectionTypeEditor : TypeEditorBase {
    /// <summary>
    /// Hands the value to the base class's string editor with mode 0 and returns whatever that
    /// editor produces.
    /// </summary>
    public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value) {
      return OpenStringEditor(0, context, provider, value);
    }
  }
}

namespace Licensing {
  /// <summary>An adapter class from the user coded schema definition to the internal schema definition interface.</summary>
  class SchemaDefinitionAdapter : CommandOptions {
    /// <summary>
    /// May be null; both members below then return an empty result instead of calling through.
    /// </summary>
    private System.Data.CData.ApacheHive.ISchemaDefinition definition;
    public SchemaDefinitionAdapter(System.Data.CData.ApacheHive.ISchemaDefinition definition) { this.definition = definition; }
    /// <summary>
    /// With no definition an empty list is returned; otherwise the cast assumes ListSchemas returns
    /// an ItemList&lt;string&gt;, and any other type throws InvalidCastException.
    /// </summary>
    public ItemList<string> ListSchemaNames() { if (definition == null) return new ItemList<string>(); return (ItemList<string>)definition.ListSchemas(); }
    /// <summary>
    /// Returns null without a definition; otherwise the table name is forwarded unchanged and the
    /// definition's schema text is returned.
    /// </summary>
    public string FetchSchema(string tableName) { if (definition == null) return null; return definition.GetSchema(tableName); }
  }
}
