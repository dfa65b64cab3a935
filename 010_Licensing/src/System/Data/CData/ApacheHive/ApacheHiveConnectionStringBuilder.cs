using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Drawing.Design;
using System.Text.RegularExpressions;

using Licensing;

namespace System.Data.CData.ApacheHive {
  /// <summary>
  /// Builder for the provider's connection string. Reads and writes on the base store go through
  /// the overridden indexer, Keys, ContainsKey, Remove and Clear below, so the typed fields and the
  /// stored keyword/value pairs stay in agreement. User is marked as the designer's default
  /// property.
  /// </summary>
  [TypeConverter(typeof(ApacheHiveConnectionStringBuilderPropertySorter))]
  [DefaultProperty("User")]
  public class ApacheHiveConnectionStringBuilder : DbConnectionStringBuilder {
    #region Fields

    /// <summary>
    /// Backing fields hold the current typed value of each option. Boolean options use bool, and
    /// every other option is a string, including numeric ones such as ports, sizes and timeouts,
    /// which are never parsed here. Declarations carry no defaults; Clear assigns them when the
    /// constructor runs.
    /// </summary>
    private string _AuthScheme;
    private bool _AutoCache;
    private string _CacheConnection;
    private string _CacheLocation;
    private bool _CacheMetadata;
    private string _CacheProvider;
    private string _CacheTolerance;
    private string _ConnectionLifeTime;
    private string _Database;
    private string _FailoverHosts;
    private string _FirewallPassword;
    private string _FirewallPort;
    private string _FirewallServer;
    private string _FirewallType;
    private string _FirewallUser;
    private string _HTTPPath;
    private string _KerberosKDC;
    private string _KerberosKeytabFile;
    private string _KerberosRealm;
    private string _KerberosSPN;
    private string _Location;
    private string _Logfile;
    private string _MaxLogFileSize;
    private string _MaxRows;
    private bool _Offline;
    private string _Other;
    private string _PageSize;
    private string _Password;
    private string _PoolIdleTimeout;
    private string _PoolMaxSize;
    private string _PoolMinSize;
    private string _PoolWaitTime;
    private string _Port;
    private string _ProtocolVersion;
    private string _ProxyAuthScheme;
    private bool _ProxyAutoDetect;
    private string _ProxyExceptions;
    private string _ProxyPassword;
    private string _ProxyPort;
    private string _ProxyServer;
    private string _ProxySSLType;
    private string _ProxyUser;
    private string _PseudoColumns;
    private bool _QueryPassthrough;
    private bool _Readonly;
    private string _RTK;
    private string _Server;
    private string _ServerConfigurations;
    private string _SSLServerCert;
    private bool _SupportEnhancedSQL;
    private string _Tables;
    private string _Timeout;
    private string _TransportMode;
    private bool _UseConnectionPooling;
    private string _User;
    private bool _UseShowDatabasesQuery;
    private bool _UseShowTablesQuery;
    private bool _UseSSL;
    private bool _UseZookeeperDiscovery;
    private string _Verbosity;
    private string _Views;
    private string _ZookeeperNamespace;
    
    #endregion

    #region Card Methods

    /// <summary>
    /// Chains to the string constructor with an empty string, so a new instance goes through Clear
    /// and then the empty-string path of the ConnectionString setter.
    /// </summary>
    public ApacheHiveConnectionStringBuilder() : this("") { }

    // Legal keywords (accommodates IDE designers).
    private ReadOnlyCollection<string> _validKeyWords = null;

    /// <summary>
    /// Case-insensitive ordinal comparer shared by Remove, ContainsKey, TryGetValue and
    /// TrySetValue, so "PORT", "port" and "Port" all match the same option.
    /// </summary>
    readonly StringComparer _comparer = StringComparer.OrdinalIgnoreCase;

    /// <summary>
    /// Clear runs first so every field holds its default before the input is parsed; any option
    /// absent from connString keeps that default.
    /// </summary>
    public ApacheHiveConnectionStringBuilder(string connString) {
      // Resets fields, empties the base store and drops the extra-option dictionary, so the
      // instance starts from a known state even if the base constructor stored anything.
      Clear();
      // Assigns through this class's ConnectionString property, so the input is parsed and
      // normalized before the base class sees it.
      ConnectionString = connString;
    }

    /// <summary>
    /// Builds and parses the connection string text. The getter reports what is stored, not what
    /// the fields say, so a field still at its default never appears in the output.
    /// </summary>
    public string ConnectionString {
      get {
        // ConnectionStringWriter accumulates key/value pairs and produces the final text in its
        // ToString call at the end of the getter.
        var writer = new ConnectionStringWriter();
        // Walks the display names from Keys, so documented options come out in that fixed order
        // rather than in the order they were set.
        foreach (string key in Keys) {
          string lcKey = key.ToLowerInvariant();
          // ShouldSerialize is asked with the lowercased display name, and the base store ignores
          // case. Example: after setting only Port to "443", "port" is found and written, while
          // "auth scheme" is skipped even though its field holds "PLAIN".
          if (ShouldSerialize(lcKey)) {
            object value;
            // TryGetValue strips the space out of "auth scheme" and matches "authscheme"; the
            // indexer then reads the same property again, and the value is converted with the
            // invariant culture so booleans become "True" or "False".
            if (TryGetValue(lcKey, out value)) {
              writer.Append(lcKey, this[lcKey] == null ? null : Convert.ToString(this[lcKey], System.Globalization.CultureInfo.InvariantCulture));
            }
          }
        }

        // Extra options are appended after the documented ones, and only names in the fixed
        // provider list are emitted, so keys beginning with _persist_ are never written out.
        foreach (string key in ProviderUndocumentedPropertyList) {
          string lcKey = key.ToLowerInvariant();
          // Only extra options that were actually recorded are written; a known extra name that
          // was never set contributes nothing.
          if (UndocumentedProperties.ContainsKey(lcKey)) {
            writer.Append(lcKey, UndocumentedProperties[lcKey]);
          }
        }
        return writer.ToString();
      }

      set {
        // A null or empty string bypasses the parser and goes straight to the base setter, which
        // leaves the store empty.
        if (string.IsNullOrEmpty(value)) {
          base.ConnectionString = value;
          return;
        }

        // The input is read pair by pair and re-emitted through the writer, so the base class
        // parses the writer's normalized text rather than the caller's raw string.
        var parser = new ConnectionStringParser(value);
        var writer = new ConnectionStringWriter();

        ConnectionStringPair current;

        // Read returns null once the input is exhausted, ending the loop; pairs are copied in the
        // order they appear.
        while ((current = parser.Read()) != null) {
          writer.Append(current.Key, current.Value);
        }

        // The base setter parses this text and feeds each pair back through the overridden
        // indexer, which lands in TrySetValue and the typed property setters.
        base.ConnectionString = writer.ToString();
      }
    }

    #endregion

    #region Properties

    /// <summary>
    /// The CandidateValue list is offered to designers only; the setter stores any string without
    /// checking it against the four schemes. "PLAIN" is the value Clear and Remove restore.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Auth Scheme")]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [MyBrowsable]
    [Category("Authentication")]
    [Description("The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS.")]
    [CandidateValue("NOSASL,PLAIN,LDAP,KERBEROS")]
    [DefaultValue("PLAIN")]
    public string AuthScheme
    {
      get { return _AuthScheme; }
      // The key passed to SetValue must equal the DisplayName, the Keys entry and the Remove
      // string for this option; otherwise ShouldSerialize and Remove would look under a different
      // name than the one stored.
      set { _AuthScheme = value; SetValue("Auth Scheme", value); }
    }

    /// <summary>
    /// A boolean option. The stored text is "True" or "False" from Convert.ToString, and assigning
    /// through the indexer uses Convert.ToBoolean, so "true" or "FALSE" work while "1" or "yes"
    /// throw FormatException.
    /// </summary>
    [Category("Caching")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .")]
    [DefaultValue(false)]
    [DisplayName("Auto Cache")]
    public bool AutoCache
    {
      get { return _AutoCache; }
      set { _AutoCache = value; SetValue("Auto Cache", value); }
    }

    /// <summary>
    /// An empty default means nothing is stored until this option is set, so an untouched builder
    /// emits no cache connection entry.
    /// </summary>
    [DefaultValue("")]
    [DisplayName("Cache Connection")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("Caching")]
    [Description("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.")]
    public string CacheConnection
    {
      get { return _CacheConnection; }
      set { _CacheConnection = value; SetValue("Cache Connection", value); }
    }

    /// <summary>
    /// The default path keeps %APPDATA% as literal text; nothing in this builder expands the
    /// environment variable.
    /// </summary>
    [Category("Caching")]
    [DisplayName("Cache Location")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Specifies the path to the cache when caching to a file.")]
    [DefaultValue("%APPDATA%\\CData\\ApacheHive Data Provider")]
    public string CacheLocation
    {
      get { return _CacheLocation; }
      set { _CacheLocation = value; SetValue("Cache Location", value); }
    }

    /// <summary>
    /// Like the other boolean options, it reads back through TryGetValue as a boxed bool rather
    /// than as text.
    /// </summary>
    [Description("This property determines whether or not to cache the table metadata to a file store.")]
    [Category("Caching")]
    [DisplayName("Cache Metadata")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    public bool CacheMetadata
    {
      get { return _CacheMetadata; }
      set { _CacheMetadata = value; SetValue("Cache Metadata", value); }
    }

    [Category("Caching")]
    [DisplayName("Cache Provider")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The name of the provider to be used to cache data.")]
    public string CacheProvider
    {
      get { return _CacheProvider; }
      set { _CacheProvider = value; SetValue("Cache Provider", value); }
    }

    /// <summary>
    /// Seconds are kept as a string; the builder accepts any text, including non-numeric values,
    /// and leaves interpretation to the code that consumes the option.
    /// </summary>
    [Description("The tolerance for stale data in the cache specified in seconds when using AutoCache .")]
    [Category("Caching")]
    [DisplayName("Cache Tolerance")]
    [DefaultValue("600")]
    [RefreshProperties(RefreshProperties.All)]
    public string CacheTolerance
    {
      get { return _CacheTolerance; }
      set { _CacheTolerance = value; SetValue("Cache Tolerance", value); }
    }

    /// <summary>
    /// An empty Category string is used for many options here; the value itself behaves like any
    /// other string option.
    /// </summary>
    [Description("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.")]
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Connection Life Time")]
    [DefaultValue("0")]
    public string ConnectionLifeTime
    {
      get { return _ConnectionLifeTime; }
      set { _ConnectionLifeTime = value; SetValue("Connection Life Time", value); }
    }

    /// <summary>
    /// Its single-word display name means the spaced and spaceless spellings are identical, which
    /// is why ContainsKey compares "Database" twice.
    /// </summary>
    [Category("Database")]
    [Description("The name of the Hive database to use by default.")]
    [DisplayName("Database")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    public string Database
    {
      get { return _Database; }
      set { _Database = value; SetValue("Database", value); }
    }

    /// <summary>
    /// Whatever list syntax the consumer expects, this builder stores the whole list as one opaque
    /// string.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [Description("This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port .")]
    [Category("")]
    [DisplayName("Failover Hosts")]
    [DefaultValue("")]
    public string FailoverHosts
    {
      get { return _FailoverHosts; }
      set { _FailoverHosts = value; SetValue("Failover Hosts", value); }
    }

    /// <summary>
    /// PasswordPropertyText only masks the value in a property grid; the text is still held in the
    /// base store and emitted as-is by the ConnectionString getter.
    /// </summary>
    [Category("Firewall")]
    [DisplayName("Firewall Password")]
    [PasswordPropertyText(true)]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A password used to authenticate to a proxy-based firewall.")]
    public string FirewallPassword
    {
      get { return _FirewallPassword; }
      set { _FirewallPassword = value; SetValue("Firewall Password", value); }
    }

    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Firewall Port")]
    [Description("The TCP port for a proxy-based firewall.")]
    public string FirewallPort
    {
      get { return _FirewallPort; }
      set { _FirewallPort = value; SetValue("Firewall Port", value); }
    }

    [Category("Firewall")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Firewall Server")]
    [Description("The name or IP address of a proxy-based firewall.")]
    public string FirewallServer
    {
      get { return _FirewallServer; }
      set { _FirewallServer = value; SetValue("Firewall Server", value); }
    }

    /// <summary>
    /// Candidate values are not enforced; "NONE" is restored by Clear and Remove.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Firewall Type")]
    [CandidateValue("NONE,TUNNEL,SOCKS4,SOCKS5")]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [Description("The protocol used by a proxy-based firewall.")]
    [DefaultValue("NONE")]
    [Category("Firewall")]
    public string FirewallType
    {
      get { return _FirewallType; }
      set { _FirewallType = value; SetValue("Firewall Type", value); }
    }

    [Category("Firewall")]
    [DisplayName("Firewall User")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The user name to use to authenticate with a proxy-based firewall.")]
    public string FirewallUser
    {
      get { return _FirewallUser; }
      set { _FirewallUser = value; SetValue("Firewall User", value); }
    }

    /// <summary>
    /// Display name "HTTP Path" normalizes to "httppath" in TryGetValue and TrySetValue.
    /// "cliservice" is restored on Clear or Remove.
    /// </summary>
    [Description("The path component of the URL endpoint when using HTTP TransportMode.")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("cliservice")]
    [DisplayName("HTTP Path")]
    [Category("")]
    public string HTTPPath
    {
      get { return _HTTPPath; }
      set { _HTTPPath = value; SetValue("HTTP Path", value); }
    }

    /// <summary>
    /// The four Kerberos options are independent strings; this builder does not require them to be
    /// set together.
    /// </summary>
    [DisplayName("Kerberos KDC")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The Kerberos Key Distribution Center (KDC) service used to authenticate the user.")]
    [Category("Kerberos")]
    public string KerberosKDC
    {
      get { return _KerberosKDC; }
      set { _KerberosKDC = value; SetValue("Kerberos KDC", value); }
    }

    [Category("Kerberos")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Kerberos Keytab File")]
    [Description("The Keytab file containing your pairs of Kerberos principals and encrypted keys.")]
    public string KerberosKeytabFile
    {
      get { return _KerberosKeytabFile; }
      set { _KerberosKeytabFile = value; SetValue("Kerberos Keytab File", value); }
    }

    [Category("Kerberos")]
    [DisplayName("Kerberos Realm")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The Kerberos Realm used to authenticate the user with.")]
    public string KerberosRealm
    {
      get { return _KerberosRealm; }
      set { _KerberosRealm = value; SetValue("Kerberos Realm", value); }
    }

    [Category("Kerberos")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Kerberos SPN")]
    [Description("The Service Principal Name for the Kerberos Domain Controller.")]
    public string KerberosSPN
    {
      get { return _KerberosSPN; }
      set { _KerberosSPN = value; SetValue("Kerberos SPN", value); }
    }

    /// <summary>
    /// The default schema path, like CacheLocation's, is kept with %APPDATA% unexpanded.
    /// </summary>
    [Editor(typeof(FolderSelector), typeof(UITypeEditor))]
    [Category("Schema")]
    [DefaultValue("%APPDATA%\\CData\\ApacheHive Data Provider\\Schema")]
    [DisplayName("Location")]
    [Description("A path to the directory that contains the schema files defining tables, views, and stored procedures.")]
    [RefreshProperties(RefreshProperties.All)]
    public string Location
    {
      get { return _Location; }
      set { _Location = value; SetValue("Location", value); }
    }

    /// <summary>
    /// An empty default means no log file entry appears in the output until one is set.
    /// </summary>
    [Category("Logging")]
    [DisplayName("Logfile")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("A path to the log file.")]
    [Editor(typeof(FileSelector), typeof(UITypeEditor))]
    public string Logfile
    {
      get { return _Logfile; }
      set { _Logfile = value; SetValue("Logfile", value); }
    }

    /// <summary>
    /// The size keeps its unit suffix, as in "100MB", and is not parsed into a number here.
    /// </summary>
    [Category("Logging")]
    [DisplayName("Max Log File Size")]
    [DefaultValue("100MB")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.")]
    public string MaxLogFileSize
    {
      get { return _MaxLogFileSize; }
      set { _MaxLogFileSize = value; SetValue("Max Log File Size", value); }
    }

    /// <summary>
    /// Stored as the string "-1"; the builder does not interpret negative or zero values.
    /// </summary>
    [DefaultValue("-1")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Max Rows")]
    [Description("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.")]
    [Category("")]
    public string MaxRows
    {
      get { return _MaxRows; }
      set { _MaxRows = value; SetValue("Max Rows", value); }
    }

    /// <summary>
    /// Boolean option; through the indexer a null value converts to false via Convert.ToBoolean.
    /// </summary>
    [DisplayName("Offline")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("Use offline mode to get the data from the cache instead of the live source.")]
    [Category("Caching")]
    public bool Offline
    {
      get { return _Offline; }
      set { _Offline = value; SetValue("Offline", value); }
    }

    /// <summary>
    /// Held as one opaque string; any inner structure is not split or validated by this builder.
    /// </summary>
    [DisplayName("Other")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [Description("These hidden properties are used only in specific use cases.")]
    [DefaultValue("")]
    public string Other
    {
      get { return _Other; }
      set { _Other = value; SetValue("Other", value); }
    }

    /// <summary>
    /// Default "10000" is text; it is the same literal as Port's default but unrelated to it.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("10000")]
    [DisplayName("Page Size")]
    [Description("The number of results to return per request from Hive.")]
    [Category("")]
    public string PageSize
    {
      get { return _PageSize; }
      set { _PageSize = value; SetValue("Page Size", value); }
    }

    /// <summary>
    /// Masked in designers by PasswordPropertyText, but stored and serialized as plain text like
    /// every other option.
    /// </summary>
    [Category("Authentication")]
    [PasswordPropertyText(true)]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The password used to authenticate with Hive.")]
    [DisplayName("Password")]
    public string Password
    {
      get { return _Password; }
      set { _Password = value; SetValue("Password", value); }
    }

    /// <summary>
    /// Empty default, unlike PoolMaxSize and PoolMinSize, which default to "100" and "1".
    /// </summary>
    [Category("")]
    [DefaultValue("")]
    [Description("The allowed idle time for a connection before it is closed.")]
    [DisplayName("Pool Idle Timeout")]
    [RefreshProperties(RefreshProperties.All)]
    public string PoolIdleTimeout
    {
      get { return _PoolIdleTimeout; }
      set { _PoolIdleTimeout = value; SetValue("Pool Idle Timeout", value); }
    }

    /// <summary>
    /// No check relates the maximum to PoolMinSize; each pool option is stored independently.
    /// </summary>
    [DisplayName("Pool Max Size")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The maximum connections in the pool.")]
    [DefaultValue("100")]
    [Category("")]
    public string PoolMaxSize
    {
      get { return _PoolMaxSize; }
      set { _PoolMaxSize = value; SetValue("Pool Max Size", value); }
    }

    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Pool Min Size")]
    [Description("The minimum number of connections in the pool.")]
    [DefaultValue("1")]
    public string PoolMinSize
    {
      get { return _PoolMinSize; }
      set { _PoolMinSize = value; SetValue("Pool Min Size", value); }
    }

    [Category("")]
    [DisplayName("Pool Wait Time")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Description("The max seconds to wait for an available connection.")]
    public string PoolWaitTime
    {
      get { return _PoolWaitTime; }
      set { _PoolWaitTime = value; SetValue("Pool Wait Time", value); }
    }

    /// <summary>
    /// The port is a string, so "abc" is accepted here; "10000" is restored by Clear and Remove.
    /// </summary>
    [Description("The port for the connection to the HiveServer2 instance.")]
    [DisplayName("Port")]
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    [MyBrowsable]
    [DefaultValue("10000")]
     public string Port
    {
      get { return _Port; }
      set { _Port = value; SetValue("Port", value); }
    }

    /// <summary>
    /// The candidates "1" to "11" are a designer hint only; the setter stores whatever string it
    /// receives.
    /// </summary>
    [CandidateValue("1,2,3,4,5,6,7,8,9,10,11")]
    [Category("Authentication")]
    [DefaultValue("1")]
    [RefreshProperties(RefreshProperties.All)]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [Description("The Protocol Version used to authenticate with Hive.")]
    [DisplayName("Protocol Version")]
    public string ProtocolVersion
    {
      get { return _ProtocolVersion; }
      set { _ProtocolVersion = value; SetValue("Protocol Version", value); }
    }

    /// <summary>
    /// Default "BASIC", restored by Clear and Remove; candidates are not enforced.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Proxy Auth Scheme")]
    [CandidateValue("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY")]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [Description("The authentication type to use to authenticate to the ProxyServer proxy.")]
    [DefaultValue("BASIC")]
    [Category("Proxy")]
    public string ProxyAuthScheme
    {
      get { return _ProxyAuthScheme; }
      set { _ProxyAuthScheme = value; SetValue("Proxy Auth Scheme", value); }
    }

    /// <summary>
    /// One of two boolean options whose default is true, so Clear and Remove set it back to true
    /// rather than false.
    /// </summary>
    [Description("This indicates whether to use the system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This takes precedence over other proxy settings.")]
    [Category("Proxy")]
    [DefaultValue(true)]
    [DisplayName("Proxy Auto Detect")]
    [RefreshProperties(RefreshProperties.All)]
    public bool ProxyAutoDetect
    {
      get { return _ProxyAutoDetect; }
      set { _ProxyAutoDetect = value; SetValue("Proxy Auto Detect", value); }
    }

    /// <summary>
    /// Stored verbatim; the semicolon-separated list is not split here.
    /// </summary>
    [Category("Proxy")]
    [DisplayName("Proxy Exceptions")]
    [Description("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    public string ProxyExceptions
    {
      get { return _ProxyExceptions; }
      set { _ProxyExceptions = value; SetValue("Proxy Exceptions", value); }
    }

    /// <summary>
    /// Masked only in designers; emitted as plain text by the ConnectionString getter once set.
    /// </summary>
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [PasswordPropertyText(true)]
    [Description("A password to be used to authenticate to the ProxyServer proxy.")]
    [DisplayName("Proxy Password")]
    [DefaultValue("")]
    public string ProxyPassword
    {
      get { return _ProxyPassword; }
      set { _ProxyPassword = value; SetValue("Proxy Password", value); }
    }

    /// <summary>
    /// Default "80" as text; the proxy options do not depend on one another in this builder.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [Description("The TCP port the ProxyServer proxy is running on.")]
    [DefaultValue("80")]
    [DisplayName("Proxy Port")]
    [Category("Proxy")]
    public string ProxyPort
    {
      get { return _ProxyPort; }
      set { _ProxyPort = value; SetValue("Proxy Port", value); }
    }

    [DefaultValue("")]
    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The hostname or IP address of a proxy to route HTTP traffic through.")]
    [DisplayName("Proxy Server")]
    public string ProxyServer
    {
      get { return _ProxyServer; }
      set { _ProxyServer = value; SetValue("Proxy Server", value); }
    }

    /// <summary>
    /// Default "AUTO"; the candidate list is not checked by the setter.
    /// </summary>
    [DefaultValue("AUTO")]
    [DisplayName("Proxy SSL Type")]
    [CandidateValue("AUTO,ALWAYS,NEVER,TUNNEL")]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [RefreshProperties(RefreshProperties.All)]
    [Description("The SSL type to use when connecting to the ProxyServer proxy.")]
    [Category("Proxy")]
    public string ProxySSLType
    {
      get { return _ProxySSLType; }
      set { _ProxySSLType = value; SetValue("Proxy SSL Type", value); }
    }

    [Category("Proxy")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Proxy User")]
    [Description("A user name to be used to authenticate to the ProxyServer proxy.")]
    public string ProxyUser
    {
      get { return _ProxyUser; }
      set { _ProxyUser = value; SetValue("Proxy User", value); }
    }

    /// <summary>
    /// Empty default; the string is not parsed by this builder.
    /// </summary>
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [DisplayName("Pseudo Columns")]
    [Category("")]
    [Description("This property indicates whether or not to include pseudo columns as columns to the table.")]
    public string PseudoColumns
    {
      get { return _PseudoColumns; }
      set { _PseudoColumns = value; SetValue("Pseudo Columns", value); }
    }

    /// <summary>
    /// Boolean option, converted from text with Convert.ToBoolean when set through the indexer.
    /// </summary>
    [DisplayName("Query Passthrough")]
    [DefaultValue(false)]
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("This option passes the query to Hive as-is.")]
    public bool QueryPassthrough
    {
      get { return _QueryPassthrough; }
      set { _QueryPassthrough = value; SetValue("Query Passthrough", value); }
    }

    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [DisplayName("Readonly")]
    [Description("You can use this property to enforce read-only access to Apache Hive from the provider.")]
    public bool Readonly
    {
      get { return _Readonly; }
      set { _Readonly = value; SetValue("Readonly", value); }
    }

    /// <summary>
    /// A plain string option; like every other option it is written out only after being explicitly
    /// set.
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("RTK")]
    [Description("The runtime key used for licensing.")]
    public string RTK
    {
      get { return _RTK; }
      set { _RTK = value; SetValue("RTK", value); }
    }

    /// <summary>
    /// Empty by default, so a fresh builder emits no server entry.
    /// </summary>
    [Category("Authentication")]
    [RefreshProperties(RefreshProperties.All)]
    [MyBrowsable]
    [Description("The host name or IP address of the server hosting HiveServer2.")]
    [DisplayName("Server")]
    [DefaultValue("")]
    public string Server
    {
      get { return _Server; }
      set { _Server = value; SetValue("Server", value); }
    }

    /// <summary>
    /// Stored as a single string; no name-value parsing happens here.
    /// </summary>
    [Description("A name-value list of server configuration variables to override the server defaults.")]
    [DisplayName("Server Configurations")]
    [DefaultValue("")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    public string ServerConfigurations
    {
      get { return _ServerConfigurations; }
      set { _ServerConfigurations = value; SetValue("Server Configurations", value); }
    }

    /// <summary>
    /// The multiline editor lets the value contain line breaks, and they are stored unchanged.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [Editor(typeof(System.ComponentModel.Design.MultilineStringEditor), typeof(UITypeEditor))]
    [Description("The certificate to be accepted from the server when connecting using TLS/SSL.")]
    [Category("")]
    [DisplayName("SSL Server Cert")]
    public string SSLServerCert
    {
      get { return _SSLServerCert; }
      set { _SSLServerCert = value; SetValue("SSL Server Cert", value); }
    }

    /// <summary>
    /// The other boolean option that defaults to true; Clear and Remove restore true.
    /// </summary>
    [DisplayName("Support Enhanced SQL")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [Description("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.")]
    [DefaultValue(true)]
    public bool SupportEnhancedSQL
    {
      get { return _SupportEnhancedSQL; }
      set { _SupportEnhancedSQL = value; SetValue("Support Enhanced SQL", value); }
    }

    /// <summary>
    /// The comma-separated list is stored as one string and not split here.
    /// </summary>
    [DisplayName("Tables")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.")]
    [DefaultValue("")]
    [Category("Schema")]
    public string Tables
    {
      get { return _Tables; }
      set { _Tables = value; SetValue("Tables", value); }
    }

    /// <summary>
    /// Seconds as text, default "60"; no numeric check is made.
    /// </summary>
    [DisplayName("Timeout")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [DefaultValue("60")]
    [Description("The value in seconds until the timeout error is thrown, canceling the operation.")]
    public string Timeout
    {
      get { return _Timeout; }
      set { _Timeout = value; SetValue("Timeout", value); }
    }

    /// <summary>
    /// Default "BINARY"; any string is accepted by the setter despite the candidate list.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [MyBrowsable]
    [TypeConverter(typeof(ApacheHiveConnectionStringBuilderConverter))]
    [DisplayName("Transport Mode")]
    [DefaultValue("BINARY")]
    [CandidateValue("BINARY,HTTP")]
    [Category("Authentication")]
    [Description("The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP.")]
    public string TransportMode
    {
      get { return _TransportMode; }
      set { _TransportMode = value; SetValue("Transport Mode", value); }
    }

    /// <summary>
    /// Boolean option, default false.
    /// </summary>
    [DisplayName("Use Connection Pooling")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [DefaultValue(false)]
    [Description("This property enables connection pooling.")]
    public bool UseConnectionPooling
    {
      get { return _UseConnectionPooling; }
      set { _UseConnectionPooling = value; SetValue("Use Connection Pooling", value); }
    }

    /// <summary>
    /// Also the class's DefaultProperty, so designers select it first.
    /// </summary>
    [DefaultValue("")]
    [Category("Authentication")]
    [Description("The username used to authenticate with Hive.")]
    [DisplayName("User")]
    [RefreshProperties(RefreshProperties.All)]
    public string User
    {
      get { return _User; }
      set { _User = value; SetValue("User", value); }
    }

    /// <summary>
    /// Boolean option, default false, converted like the others when set through the indexer.
    /// </summary>
    [DisplayName("Use Show Databases Query")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API.")]
    [Category("")]
    public bool UseShowDatabasesQuery
    {
      get { return _UseShowDatabasesQuery; }
      set { _UseShowDatabasesQuery = value; SetValue("Use Show Databases Query", value); }
    }

    /// <summary>
    /// Boolean option, default false.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Description("This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API.")]
    [Category("")]
    [DisplayName("Use Show Tables Query")]
    public bool UseShowTablesQuery
    {
      get { return _UseShowTablesQuery; }
      set { _UseShowTablesQuery = value; SetValue("Use Show Tables Query", value); }
    }

    /// <summary>
    /// Display name "Use SSL" normalizes to "usessl". For example, this["use ssl"] = "true" sets
    /// the field to true and stores "True" under "Use SSL".
    /// </summary>
    [DisplayName("Use SSL")]
    [RefreshProperties(RefreshProperties.All)]
    [Category("")]
    [Description("Specifies whether to use SSL Encryption when connecting to Hive.")]
    [DefaultValue(false)]
    public bool UseSSL
    {
      get { return _UseSSL; }
      set { _UseSSL = value; SetValue("Use SSL", value); }
    }

    /// <summary>
    /// Boolean option, default false.
    /// </summary>
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue(false)]
    [Category("")]
    [DisplayName("Use Zookeeper Discovery")]
    [Description("Specifies whether to use ZooKeeper Service Discovery.")]
    public bool UseZookeeperDiscovery
    {
      get { return _UseZookeeperDiscovery; }
      set { _UseZookeeperDiscovery = value; SetValue("Use Zookeeper Discovery", value); }
    }

    /// <summary>
    /// The level is kept as the string "1" by default and not range-checked.
    /// </summary>
    [DisplayName("Verbosity")]
    [Category("Logging")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("1")]
    [Description("The verbosity level that determines the amount of detail included in the log file.")]
    public string Verbosity
    {
      get { return _Verbosity; }
      set { _Verbosity = value; SetValue("Verbosity", value); }
    }

    /// <summary>
    /// Stored as one string and not split here.
    /// </summary>
    [DefaultValue("")]
    [DisplayName("Views")]
    [RefreshProperties(RefreshProperties.All)]
    [Description("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.")]
    [Category("Schema")]
    public string Views
    {
      get { return _Views; }
      set { _Views = value; SetValue("Views", value); }
    }

    /// <summary>
    /// Last documented option; its spaceless form "ZookeeperNamespace" is accepted by ContainsKey,
    /// but Remove matches only "Zookeeper Namespace".
    /// </summary>
    [Category("")]
    [RefreshProperties(RefreshProperties.All)]
    [DefaultValue("")]
    [DisplayName("Zookeeper Namespace")]
    [Description("The namespace configured on ZooKeeper for the Hive Server 2 znodes.")]
    public string ZookeeperNamespace
    {
      get { return _ZookeeperNamespace; }
      set { _ZookeeperNamespace = value; SetValue("Zookeeper Namespace", value); }
    }

#endregion

    #region Indexer

    /// <summary>
    /// Typed access by keyword. Both directions accept any spelling that TryGetValue and
    /// TrySetValue normalize, and throw ArgumentException for names neither method recognizes.
    /// </summary>
    public override object this[string key] {
      get {
        object value = null;
        // Known extra option names always succeed here, so reading one that was never set returns
        // null instead of throwing.
        if(TryGetValue(key, out value)) {
          return value;
        }

        // Reached only for names that match no documented option, no extra option name and no
        // _persist_ prefix.
        throw InvalidKeyword(key);
      }

      set {
        // A false result means no option matched; a FormatException from Convert.ToBoolean escapes
        // directly rather than becoming this ArgumentException.
        if (!TrySetValue(key, value)) {
          throw InvalidKeyword(key);
        }
      }
    }

    #endregion

    #region Methods

    /// <summary>
    /// Restores every field default without calling the property setters, so nothing is written
    /// back into the base store. The base store is then emptied and the extra-option dictionary
    /// dropped. Afterwards the properties report defaults, but ConnectionString is empty.
    /// </summary>
    public override void Clear() {
      // These defaults must match both the DefaultValue attributes and the values assigned in
      // Remove; a mismatch would make a removed option differ from a cleared one.
      _AuthScheme = "PLAIN";
      _AutoCache = false;
      _CacheConnection = "";
      _CacheLocation = "%APPDATA%\\CData\\ApacheHive Data Provider";
      _CacheMetadata = false;
      _CacheProvider = "";
      _CacheTolerance = "600";
      _ConnectionLifeTime = "0";
      _Database = "";
      _FailoverHosts = "";
      _FirewallPassword = "";
      _FirewallPort = "";
      _FirewallServer = "";
      _FirewallType = "NONE";
      _FirewallUser = "";
      _HTTPPath = "cliservice";
      _KerberosKDC = "";
      _KerberosKeytabFile = "";
      _KerberosRealm = "";
      _KerberosSPN = "";
      _Location = "%APPDATA%\\CData\\ApacheHive Data Provider\\Schema";
      _Logfile = "";
      _MaxLogFileSize = "100MB";
      _MaxRows = "-1";
      _Offline = false;
      _Other = "";
      _PageSize = "10000";
      _Password = "";
      _PoolIdleTimeout = "";
      _PoolMaxSize = "100";
      _PoolMinSize = "1";
      _PoolWaitTime = "";
      _Port = "10000";
      _ProtocolVersion = "1";
      _ProxyAuthScheme = "BASIC";
      _ProxyAutoDetect = true;
      _ProxyExceptions = "";
      _ProxyPassword = "";
      _ProxyPort = "80";
      _ProxyServer = "";
      _ProxySSLType = "AUTO";
      _ProxyUser = "";
      _PseudoColumns = "";
      _QueryPassthrough = false;
      _Readonly = false;
      _RTK = "";
      _Server = "";
      _ServerConfigurations = "";
      _SSLServerCert = "";
      _SupportEnhancedSQL = true;
      _Tables = "";
      _Timeout = "60";
      _TransportMode = "BINARY";
      _UseConnectionPooling = false;
      _User = "";
      _UseShowDatabasesQuery = false;
      _UseShowTablesQuery = false;
      _UseSSL = false;
      _UseZookeeperDiscovery = false;
      _Verbosity = "1";
      _Views = "";
      _ZookeeperNamespace = "";

      // Empties the keyword/value store, so ShouldSerialize reports false for every option until
      // its property is set again.
      base.Clear();

      // Setting the field to null rather than clearing the dictionary lets UndocumentedProperties
      // create a fresh one on its next use.
      _undocumentedProperties = null;
    }

    /// <summary>
    /// Returns the spaced display names of the documented options only; extra option names are not
    /// included. This list drives the order of the ConnectionString getter.
    /// </summary>
    public override ICollection Keys {
      get {
        // The list is built on first access and cached per instance in a read-only wrapper, so
        // callers cannot add names to it.
        if (_validKeyWords == null)
        {
          List<string> keyList = new List<string>();
          keyList.Add("Auth Scheme");
          keyList.Add("Auto Cache");
          keyList.Add("Cache Connection");
          keyList.Add("Cache Location");
          keyList.Add("Cache Metadata");
          keyList.Add("Cache Provider");
          keyList.Add("Cache Tolerance");
          keyList.Add("Connection Life Time");
          keyList.Add("Database");
          keyList.Add("Failover Hosts");
          keyList.Add("Firewall Password");
          keyList.Add("Firewall Port");
          keyList.Add("Firewall Server");
          keyList.Add("Firewall Type");
          keyList.Add("Firewall User");
          keyList.Add("HTTP Path");
          keyList.Add("Kerberos KDC");
          keyList.Add("Kerberos Keytab File");
          keyList.Add("Kerberos Realm");
          keyList.Add("Kerberos SPN");
          keyList.Add("Location");
          keyList.Add("Logfile");
          keyList.Add("Max Log File Size");
          keyList.Add("Max Rows");
          keyList.Add("Offline");
          keyList.Add("Other");
          keyList.Add("Page Size");
          keyList.Add("Password");
          keyList.Add("Pool Idle Timeout");
          keyList.Add("Pool Max Size");
          keyList.Add("Pool Min Size");
          keyList.Add("Pool Wait Time");
          keyList.Add("Port");
          keyList.Add("Protocol Version");
          keyList.Add("Proxy Auth Scheme");
          keyList.Add("Proxy Auto Detect");
          keyList.Add("Proxy Exceptions");
          keyList.Add("Proxy Password");
          keyList.Add("Proxy Port");
          keyList.Add("Proxy Server");
          keyList.Add("Proxy SSL Type");
          keyList.Add("Proxy User");
          keyList.Add("Pseudo Columns");
          keyList.Add("Query Passthrough");
          keyList.Add("Readonly");
          keyList.Add("RTK");
          keyList.Add("Server");
          keyList.Add("Server Configurations");
          keyList.Add("SSL Server Cert");
          keyList.Add("Support Enhanced SQL");
          keyList.Add("Tables");
          keyList.Add("Timeout");
          keyList.Add("Transport Mode");
          keyList.Add("Use Connection Pooling");
          keyList.Add("User");
          keyList.Add("Use Show Databases Query");
          keyList.Add("Use Show Tables Query");
          keyList.Add("Use SSL");
          keyList.Add("Use Zookeeper Discovery");
          keyList.Add("Verbosity");
          keyList.Add("Views");
          keyList.Add("Zookeeper Namespace");
          // The cached collection is reused on every later call; it holds one entry per backing
          // field.
          _validKeyWords = new ReadOnlyCollection<string>(keyList.ToArray());
        }

        return _validKeyWords;
      }
    }

    /// <summary>
    /// Removes a documented option from the base store and resets its field to the same default
    /// Clear uses. Only the spaced display name matches, ignoring case. The "&amp;&amp;" means
    /// base.Remove runs only for the matching name.
    /// </summary>
    public override bool Remove(string key) {
      // Example: Remove("auth scheme") matches, base.Remove succeeds if the option was stored, and
      // the field returns to "PLAIN". Remove("AuthScheme") matches no branch, and an option that
      // was never stored leaves its field untouched.
      if (0 == _comparer.Compare(key, "Auth Scheme") && base.Remove(key)) {
        _AuthScheme = "PLAIN";
        return true;
      }

      if (0 == _comparer.Compare(key, "Auto Cache") && base.Remove(key)) {
        _AutoCache = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Cache Connection") && base.Remove(key)) {
        _CacheConnection = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Cache Location") && base.Remove(key)) {
        _CacheLocation = "%APPDATA%\\CData\\ApacheHive Data Provider";
        return true;
      }

      if (0 == _comparer.Compare(key, "Cache Metadata") && base.Remove(key)) {
        _CacheMetadata = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Cache Provider") && base.Remove(key)) {
        _CacheProvider = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Cache Tolerance") && base.Remove(key)) {
        _CacheTolerance = "600";
        return true;
      }

      if (0 == _comparer.Compare(key, "Connection Life Time") && base.Remove(key)) {
        _ConnectionLifeTime = "0";
        return true;
      }

      if (0 == _comparer.Compare(key, "Database") && base.Remove(key)) {
        _Database = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Failover Hosts") && base.Remove(key)) {
        _FailoverHosts = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Firewall Password") && base.Remove(key)) {
        _FirewallPassword = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Firewall Port") && base.Remove(key)) {
        _FirewallPort = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Firewall Server") && base.Remove(key)) {
        _FirewallServer = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Firewall Type") && base.Remove(key)) {
        _FirewallType = "NONE";
        return true;
      }

      if (0 == _comparer.Compare(key, "Firewall User") && base.Remove(key)) {
        _FirewallUser = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "HTTP Path") && base.Remove(key)) {
        _HTTPPath = "cliservice";
        return true;
      }

      if (0 == _comparer.Compare(key, "Kerberos KDC") && base.Remove(key)) {
        _KerberosKDC = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Kerberos Keytab File") && base.Remove(key)) {
        _KerberosKeytabFile = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Kerberos Realm") && base.Remove(key)) {
        _KerberosRealm = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Kerberos SPN") && base.Remove(key)) {
        _KerberosSPN = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Location") && base.Remove(key)) {
        _Location = "%APPDATA%\\CData\\ApacheHive Data Provider\\Schema";
        return true;
      }

      if (0 == _comparer.Compare(key, "Logfile") && base.Remove(key)) {
        _Logfile = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Max Log File Size") && base.Remove(key)) {
        _MaxLogFileSize = "100MB";
        return true;
      }

      if (0 == _comparer.Compare(key, "Max Rows") && base.Remove(key)) {
        _MaxRows = "-1";
        return true;
      }

      if (0 == _comparer.Compare(key, "Offline") && base.Remove(key)) {
        _Offline = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Other") && base.Remove(key)) {
        _Other = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Page Size") && base.Remove(key)) {
        _PageSize = "10000";
        return true;
      }

      if (0 == _comparer.Compare(key, "Password") && base.Remove(key)) {
        _Password = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Pool Idle Timeout") && base.Remove(key)) {
        _PoolIdleTimeout = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Pool Max Size") && base.Remove(key)) {
        _PoolMaxSize = "100";
        return true;
      }

      if (0 == _comparer.Compare(key, "Pool Min Size") && base.Remove(key)) {
        _PoolMinSize = "1";
        return true;
      }

      if (0 == _comparer.Compare(key, "Pool Wait Time") && base.Remove(key)) {
        _PoolWaitTime = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Port") && base.Remove(key)) {
        _Port = "10000";
        return true;
      }

      if (0 == _comparer.Compare(key, "Protocol Version") && base.Remove(key)) {
        _ProtocolVersion = "1";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Auth Scheme") && base.Remove(key)) {
        _ProxyAuthScheme = "BASIC";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Auto Detect") && base.Remove(key)) {
        _ProxyAutoDetect = true;
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Exceptions") && base.Remove(key)) {
        _ProxyExceptions = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Password") && base.Remove(key)) {
        _ProxyPassword = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Port") && base.Remove(key)) {
        _ProxyPort = "80";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy Server") && base.Remove(key)) {
        _ProxyServer = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy SSL Type") && base.Remove(key)) {
        _ProxySSLType = "AUTO";
        return true;
      }

      if (0 == _comparer.Compare(key, "Proxy User") && base.Remove(key)) {
        _ProxyUser = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Pseudo Columns") && base.Remove(key)) {
        _PseudoColumns = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Query Passthrough") && base.Remove(key)) {
        _QueryPassthrough = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Readonly") && base.Remove(key)) {
        _Readonly = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "RTK") && base.Remove(key)) {
        _RTK = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Server") && base.Remove(key)) {
        _Server = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Server Configurations") && base.Remove(key)) {
        _ServerConfigurations = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "SSL Server Cert") && base.Remove(key)) {
        _SSLServerCert = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Support Enhanced SQL") && base.Remove(key)) {
        _SupportEnhancedSQL = true;
        return true;
      }

      if (0 == _comparer.Compare(key, "Tables") && base.Remove(key)) {
        _Tables = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Timeout") && base.Remove(key)) {
        _Timeout = "60";
        return true;
      }

      if (0 == _comparer.Compare(key, "Transport Mode") && base.Remove(key)) {
        _TransportMode = "BINARY";
        return true;
      }

      if (0 == _comparer.Compare(key, "Use Connection Pooling") && base.Remove(key)) {
        _UseConnectionPooling = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "User") && base.Remove(key)) {
        _User = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Use Show Databases Query") && base.Remove(key)) {
        _UseShowDatabasesQuery = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Use Show Tables Query") && base.Remove(key)) {
        _UseShowTablesQuery = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Use SSL") && base.Remove(key)) {
        _UseSSL = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Use Zookeeper Discovery") && base.Remove(key)) {
        _UseZookeeperDiscovery = false;
        return true;
      }

      if (0 == _comparer.Compare(key, "Verbosity") && base.Remove(key)) {
        _Verbosity = "1";
        return true;
      }

      if (0 == _comparer.Compare(key, "Views") && base.Remove(key)) {
        _Views = "";
        return true;
      }

      if (0 == _comparer.Compare(key, "Zookeeper Namespace") && base.Remove(key)) {
        _ZookeeperNamespace = "";
        return true;
      }

      // Reached for unmatched names, for options not present in the base store, and for extra
      // options, which live in a separate dictionary this method does not touch.
      return false;
    }

    /// <summary>
    /// Reports true for every documented option in either its spaceless or spaced spelling,
    /// ignoring case, whether or not it was ever set. Other names fall back to the base store.
    /// </summary>
    public override bool ContainsKey(string keyword)
    {
      // Example: on a fresh builder ContainsKey("authscheme") and ContainsKey("Auth Scheme") are
      // both true, although ShouldSerialize for the same option is false.
      if (0 == _comparer.Compare(keyword, "AuthScheme") || 0 == _comparer.Compare(keyword, "Auth Scheme"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "AutoCache") || 0 == _comparer.Compare(keyword, "Auto Cache"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "CacheConnection") || 0 == _comparer.Compare(keyword, "Cache Connection"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "CacheLocation") || 0 == _comparer.Compare(keyword, "Cache Location"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "CacheMetadata") || 0 == _comparer.Compare(keyword, "Cache Metadata"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "CacheProvider") || 0 == _comparer.Compare(keyword, "Cache Provider"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "CacheTolerance") || 0 == _comparer.Compare(keyword, "Cache Tolerance"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ConnectionLifeTime") || 0 == _comparer.Compare(keyword, "Connection Life Time"))
      {
        return true;
      }

      // Single-word names have identical spaced and spaceless forms, so both comparisons test the
      // same string.
      if (0 == _comparer.Compare(keyword, "Database") || 0 == _comparer.Compare(keyword, "Database"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FailoverHosts") || 0 == _comparer.Compare(keyword, "Failover Hosts"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FirewallPassword") || 0 == _comparer.Compare(keyword, "Firewall Password"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FirewallPort") || 0 == _comparer.Compare(keyword, "Firewall Port"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FirewallServer") || 0 == _comparer.Compare(keyword, "Firewall Server"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FirewallType") || 0 == _comparer.Compare(keyword, "Firewall Type"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "FirewallUser") || 0 == _comparer.Compare(keyword, "Firewall User"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "HTTPPath") || 0 == _comparer.Compare(keyword, "HTTP Path"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "KerberosKDC") || 0 == _comparer.Compare(keyword, "Kerberos KDC"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "KerberosKeytabFile") || 0 == _comparer.Compare(keyword, "Kerberos Keytab File"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "KerberosRealm") || 0 == _comparer.Compare(keyword, "Kerberos Realm"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "KerberosSPN") || 0 == _comparer.Compare(keyword, "Kerberos SPN"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Location") || 0 == _comparer.Compare(keyword, "Location"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Logfile") || 0 == _comparer.Compare(keyword, "Logfile"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "MaxLogFileSize") || 0 == _comparer.Compare(keyword, "Max Log File Size"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "MaxRows") || 0 == _comparer.Compare(keyword, "Max Rows"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Offline") || 0 == _comparer.Compare(keyword, "Offline"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Other") || 0 == _comparer.Compare(keyword, "Other"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PageSize") || 0 == _comparer.Compare(keyword, "Page Size"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Password") || 0 == _comparer.Compare(keyword, "Password"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PoolIdleTimeout") || 0 == _comparer.Compare(keyword, "Pool Idle Timeout"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PoolMaxSize") || 0 == _comparer.Compare(keyword, "Pool Max Size"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PoolMinSize") || 0 == _comparer.Compare(keyword, "Pool Min Size"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PoolWaitTime") || 0 == _comparer.Compare(keyword, "Pool Wait Time"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Port") || 0 == _comparer.Compare(keyword, "Port"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProtocolVersion") || 0 == _comparer.Compare(keyword, "Protocol Version"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyAuthScheme") || 0 == _comparer.Compare(keyword, "Proxy Auth Scheme"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyAutoDetect") || 0 == _comparer.Compare(keyword, "Proxy Auto Detect"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyExceptions") || 0 == _comparer.Compare(keyword, "Proxy Exceptions"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyPassword") || 0 == _comparer.Compare(keyword, "Proxy Password"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyPort") || 0 == _comparer.Compare(keyword, "Proxy Port"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyServer") || 0 == _comparer.Compare(keyword, "Proxy Server"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxySSLType") || 0 == _comparer.Compare(keyword, "Proxy SSL Type"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ProxyUser") || 0 == _comparer.Compare(keyword, "Proxy User"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "PseudoColumns") || 0 == _comparer.Compare(keyword, "Pseudo Columns"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "QueryPassthrough") || 0 == _comparer.Compare(keyword, "Query Passthrough"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Readonly") || 0 == _comparer.Compare(keyword, "Readonly"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "RTK") || 0 == _comparer.Compare(keyword, "RTK"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Server") || 0 == _comparer.Compare(keyword, "Server"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ServerConfigurations") || 0 == _comparer.Compare(keyword, "Server Configurations"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "SSLServerCert") || 0 == _comparer.Compare(keyword, "SSL Server Cert"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "SupportEnhancedSQL") || 0 == _comparer.Compare(keyword, "Support Enhanced SQL"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Tables") || 0 == _comparer.Compare(keyword, "Tables"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Timeout") || 0 == _comparer.Compare(keyword, "Timeout"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "TransportMode") || 0 == _comparer.Compare(keyword, "Transport Mode"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "UseConnectionPooling") || 0 == _comparer.Compare(keyword, "Use Connection Pooling"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "User") || 0 == _comparer.Compare(keyword, "User"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "UseShowDatabasesQuery") || 0 == _comparer.Compare(keyword, "Use Show Databases Query"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "UseShowTablesQuery") || 0 == _comparer.Compare(keyword, "Use Show Tables Query"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "UseSSL") || 0 == _comparer.Compare(keyword, "Use SSL"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "UseZookeeperDiscovery") || 0 == _comparer.Compare(keyword, "Use Zookeeper Discovery"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Verbosity") || 0 == _comparer.Compare(keyword, "Verbosity"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "Views") || 0 == _comparer.Compare(keyword, "Views"))
      {
        return true;
      }

      if (0 == _comparer.Compare(keyword, "ZookeeperNamespace") || 0 == _comparer.Compare(keyword, "Zookeeper Namespace"))
      {
        return true;
      }


      // Extra options and _persist_ keys are kept in the separate dictionary, so they are found
      // here only if the base store happens to hold them.
      return base.ContainsKey(keyword);
    }

    /// <summary>
    /// Builds the ArgumentException used by the indexer, with the offending keyword filled into a
    /// message returned by Localizer.T.
    /// </summary>
    private Exception InvalidKeyword(string keyword) {
      return new ArgumentException(Localizer.T("Keyword not supported: '{0}'", new object[] { keyword }));
    }

    /// <summary>
    /// Writes an option into the base store under its display name. A null value stays null instead
    /// of becoming an empty string; anything else is converted to text, for example true becomes
    /// "True".
    /// </summary>
    private void SetValue(string key, object value) {
      base[key] = (value == null) ? null : Convert.ToString(value);
    }

    /// <summary>
    /// Resolves a keyword to its current value. The key is normalized, then matched against
    /// documented options, then against the fixed extra-option list, then against the _persist_
    /// prefix. Documented options return the field's typed value, so boolean options come back as a
    /// boxed bool.
    /// </summary>
    public override bool TryGetValue(string key, out object value) {
    // Removes every run of whitespace and lowercases, so "Auth Scheme", "AUTH  SCHEME" and
    // "authscheme" all become "authscheme". A null key makes Regex.Replace throw
    // ArgumentNullException before any lookup.
    key = regex.Replace(key, string.Empty).ToLowerInvariant();
      // The out value starts as null, which is what callers see on a false result and for extra
      // names that were never recorded.
      value = null;
      
      if(0 == _comparer.Compare(key, "authscheme")) {
        // Reads the property, not the base store, so an unset option still yields its default,
        // here "PLAIN".
        value = AuthScheme;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "autocache")) {
        value = AutoCache;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cacheconnection")) {
        value = CacheConnection;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachelocation")) {
        value = CacheLocation;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachemetadata")) {
        value = CacheMetadata;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cacheprovider")) {
        value = CacheProvider;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachetolerance")) {
        value = CacheTolerance;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "connectionlifetime")) {
        value = ConnectionLifeTime;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "database")) {
        value = Database;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "failoverhosts")) {
        value = FailoverHosts;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallpassword")) {
        value = FirewallPassword;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallport")) {
        value = FirewallPort;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallserver")) {
        value = FirewallServer;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewalltype")) {
        value = FirewallType;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewalluser")) {
        value = FirewallUser;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "httppath")) {
        value = HTTPPath;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberoskdc")) {
        value = KerberosKDC;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberoskeytabfile")) {
        value = KerberosKeytabFile;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberosrealm")) {
        value = KerberosRealm;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberosspn")) {
        value = KerberosSPN;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "location")) {
        value = Location;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "logfile")) {
        value = Logfile;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "maxlogfilesize")) {
        value = MaxLogFileSize;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "maxrows")) {
        value = MaxRows;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "offline")) {
        value = Offline;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "other")) {
        value = Other;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "pagesize")) {
        value = PageSize;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "password")) {
        value = Password;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolidletimeout")) {
        value = PoolIdleTimeout;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolmaxsize")) {
        value = PoolMaxSize;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolminsize")) {
        value = PoolMinSize;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolwaittime")) {
        value = PoolWaitTime;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "port")) {
        value = Port;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "protocolversion")) {
        value = ProtocolVersion;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyauthscheme")) {
        value = ProxyAuthScheme;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyautodetect")) {
        value = ProxyAutoDetect;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyexceptions")) {
        value = ProxyExceptions;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxypassword")) {
        value = ProxyPassword;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyport")) {
        value = ProxyPort;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyserver")) {
        value = ProxyServer;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyssltype")) {
        value = ProxySSLType;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyuser")) {
        value = ProxyUser;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "pseudocolumns")) {
        value = PseudoColumns;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "querypassthrough")) {
        value = QueryPassthrough;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "readonly")) {
        value = Readonly;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "rtk")) {
        value = RTK;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "server")) {
        value = Server;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "serverconfigurations")) {
        value = ServerConfigurations;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "sslservercert")) {
        value = SSLServerCert;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "supportenhancedsql")) {
        value = SupportEnhancedSQL;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "tables")) {
        value = Tables;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "timeout")) {
        value = Timeout;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "transportmode")) {
        value = TransportMode;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useconnectionpooling")) {
        value = UseConnectionPooling;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "user")) {
        value = User;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useshowdatabasesquery")) {
        value = UseShowDatabasesQuery;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useshowtablesquery")) {
        value = UseShowTablesQuery;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "usessl")) {
        value = UseSSL;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "usezookeeperdiscovery")) {
        value = UseZookeeperDiscovery;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "verbosity")) {
        value = Verbosity;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "views")) {
        value = Views;
        return true;
      }
      
      if(0 == _comparer.Compare(key, "zookeepernamespace")) {
        value = ZookeeperNamespace;
        return true;
      }
      
      // The list entries are lowercase with no spaces, and List.Contains compares
      // case-sensitively, so this test works only because the key was normalized above.
      if(ProviderUndocumentedPropertyList.Contains(key)) {
        // A known extra name reports success even when unset, with the value left null.
        if(UndocumentedProperties.ContainsKey(key)) {
          value = UndocumentedProperties[key];
        } else {
          value = null;
        }
        return true;
      }

      // Any normalized key beginning with _persist_ counts as found; the prefix is lowercase, so
      // it matches after normalization.
      if (key.StartsWith("_persist_")) {
        if (!UndocumentedProperties.ContainsKey(key)) {
          // On first lookup the key is registered with Convert.ToString of the still-null value,
          // which gives an empty string. In either case the out value stays null.
          UndocumentedProperties.Add(key, Convert.ToString(value));
        }
        return true;
      }

      // A false result makes the indexer getter throw ArgumentException.
      return false;
    }

    /// <summary>
    /// Extra options keyed by their normalized lowercase name. The dictionary is created on first
    /// access, so callers never see null even after Clear.
    /// </summary>
    internal Dictionary<string, string> UndocumentedProperties
    {
      get
      {
        // Lazy creation pairs with Clear, which only nulls the field.
        if (_undocumentedProperties == null)
        {
          _undocumentedProperties = new Dictionary<string, string>();
        }

        return _undocumentedProperties;
      }
    }

    /// <summary>
    /// Backing store for UndocumentedProperties; it uses the default case-sensitive comparer, which
    /// is enough because every key written here is already lowercased.
    /// </summary>
    private Dictionary<string, string> _undocumentedProperties = null;

    private List<string> _providerUndocumentedPropertyList = null;
    /// <summary>
    /// Per-instance cache of the allowed extra option names, filled on first use.
    /// </summary>
    private List<string> ProviderUndocumentedPropertyList
    {
      get
      {
        if (_providerUndocumentedPropertyList == null)
        {
          // Each builder gets its own list instance from GetDefaultUndocumentedPropertyList.
          _providerUndocumentedPropertyList = GetDefaultUndocumentedPropertyList();
        }

        return _providerUndocumentedPropertyList;
      }
    }

    /// <summary>
    /// Returns a new list of accepted extra option names. Every entry is lowercase with no
    /// whitespace, matching the form TryGetValue and TrySetValue produce.
    /// </summary>
    private static List<string> GetDefaultUndocumentedPropertyList()
    {
      // Entries must stay lowercase and space-free; an entry with capitals or spaces could never
      // match a normalized key.
      return new List<string>(new String[] {
          "allowreadonlycolumnsinupdate",
          "batchsize",
          "booleanasbit",
          "booleancolumnsize",
          "cachecommandtimeout",
          "cachedriver",
          "cacheoptions",
          "cacheschema",
          "cachestatusconnection",
          "cachestatusprovider",
          "cachetransactionsize",
          "callbackurl",
          "charset",
          "checkpromptmode",
          "class",
          "clientculture",
          "connectonopen",
          "connecttimeout",
          "contentbidiformatstr",
          "convertdatetimetogmt",
          "culture",
          "datestringformat",
          "datetimestringformat",
          "defaultcolumnsize",
          "defaultdecimalprecision",
          "defaultdecimalscale",
          "defaultdomain",
          "defaulttimestampscale",
          "directquerylimit",
          "disabletelemetry",
          "driver",
          "emptydatevalue",
          "enableforeignkeydetection",
          "enableloosecriteriaevaluation",
          "enablemultipesyncs",
          "enablepowerbicriteriamodifier",
          "encalgo",
          "enciv",
          "enckey",
          "enckeylen",
          "excludeembeddedschemas",
          "executestoredprocforschema",
          "hideconnectionstringinlog",
          "ignoretypeerrors",
          "ignoretypes",
          "includedualtable",
          "includesynonyms",
          "jar",
          "jdbcdriverclassname",
          "jdbcurl",
          "limitkeysize",
          "logprefix",
          "maptoint",
          "maptolongvarchar",
          "maptowvarchar",
          "maximumcolumnsize",
          "maxkeycolumnsize",
          "maxprecision",
          "maxthreads",
          "metadatabidiformatstr",
          "minimumdatetime",
          "oauthtokenleasetime",
          "odadriverclass",
          "odajndiname",
          "odapassword",
          "odapropertyconfigid",
          "odaurl",
          "odauser",
          "oemkey",
          "preferreddateformats",
          "preloaddatalocation",
          "prompt",
          "querycache",
          "remarksreporting",
          "replaceinvaliddateswithnull",
          "replaceinvalidtypeswithnull",
          "replicateignoredeletederrors",
          "replicateinterval",
          "replicatestartdate",
          "returncatalog",
          "returnschema",
          "returnviewsastables",
          "schemacacheduration",
          "selectmethod",
          "setbigstringtryclob",
          "sslcert",
          "supportaccesslinkedmode",
          "throwskeynotfound",
          "timestringformat",
          "transactionasbatch",
          "uppercaseidentifiers",
          "url",
          "usecacheinaccesslinkedmode",
          "username",
          "validatestoredprocedureparameters"
      });
    }

    /// <summary>
    /// Assigns a value by keyword using the same normalization as TryGetValue, then calls the typed
    /// property setter so the field and the base store both change. Extra names go to the
    /// dictionary. Unknown names, including _persist_ keys, return false.
    /// </summary>
    private bool TrySetValue(string key, object value) {
      // Whitespace is removed and case dropped, so "Cache Location", "cachelocation" and "CACHE
      // LOCATION" all land on the same branch.
      key = regex.Replace(key, string.Empty).ToLowerInvariant();
      if(0 == _comparer.Compare(key, "authscheme")) {
        // Convert.ToString on an object turns null into an empty string, so assigning null here
        // stores "" rather than removing the option.
        AuthScheme = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "autocache")) {
        // Convert.ToBoolean accepts a bool, or a string such as "True" or "false" in any case;
        // null gives false, and text like "1" or "yes" throws FormatException.
        AutoCache = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cacheconnection")) {
        CacheConnection = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachelocation")) {
        CacheLocation = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachemetadata")) {
        CacheMetadata = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cacheprovider")) {
        CacheProvider = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "cachetolerance")) {
        CacheTolerance = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "connectionlifetime")) {
        ConnectionLifeTime = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "database")) {
        Database = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "failoverhosts")) {
        FailoverHosts = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallpassword")) {
        FirewallPassword = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallport")) {
        FirewallPort = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewallserver")) {
        FirewallServer = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewalltype")) {
        FirewallType = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "firewalluser")) {
        FirewallUser = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "httppath")) {
        HTTPPath = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberoskdc")) {
        KerberosKDC = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberoskeytabfile")) {
        KerberosKeytabFile = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberosrealm")) {
        KerberosRealm = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "kerberosspn")) {
        KerberosSPN = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "location")) {
        Location = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "logfile")) {
        Logfile = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "maxlogfilesize")) {
        MaxLogFileSize = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "maxrows")) {
        MaxRows = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "offline")) {
        Offline = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "other")) {
        Other = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "pagesize")) {
        PageSize = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "password")) {
        Password = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolidletimeout")) {
        PoolIdleTimeout = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolmaxsize")) {
        PoolMaxSize = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolminsize")) {
        PoolMinSize = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "poolwaittime")) {
        PoolWaitTime = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "port")) {
        Port = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "protocolversion")) {
        ProtocolVersion = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyauthscheme")) {
        ProxyAuthScheme = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyautodetect")) {
        ProxyAutoDetect = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyexceptions")) {
        ProxyExceptions = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxypassword")) {
        ProxyPassword = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyport")) {
        ProxyPort = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyserver")) {
        ProxyServer = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyssltype")) {
        ProxySSLType = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "proxyuser")) {
        ProxyUser = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "pseudocolumns")) {
        PseudoColumns = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "querypassthrough")) {
        QueryPassthrough = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "readonly")) {
        Readonly = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "rtk")) {
        RTK = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "server")) {
        Server = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "serverconfigurations")) {
        ServerConfigurations = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "sslservercert")) {
        SSLServerCert = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "supportenhancedsql")) {
        SupportEnhancedSQL = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "tables")) {
        Tables = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "timeout")) {
        Timeout = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "transportmode")) {
        TransportMode = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useconnectionpooling")) {
        UseConnectionPooling = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "user")) {
        User = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useshowdatabasesquery")) {
        UseShowDatabasesQuery = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "useshowtablesquery")) {
        UseShowTablesQuery = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "usessl")) {
        UseSSL = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "usezookeeperdiscovery")) {
        UseZookeeperDiscovery = Convert.ToBoolean(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "verbosity")) {
        Verbosity = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "views")) {
        Views = Convert.ToString(value);
        return true;
      }
      
      if(0 == _comparer.Compare(key, "zookeepernamespace")) {
        ZookeeperNamespace = Convert.ToString(value);
        return true;
      }

      // Only names from the fixed extra list are accepted; anything else falls through to false.
      if (ProviderUndocumentedPropertyList.Contains(key)) {
        if (UndocumentedProperties.ContainsKey(key)) {
          // A repeated assignment overwrites the earlier value, so the last setting of an extra
          // option wins.
          UndocumentedProperties[key] = Convert.ToString(value);
        } else {
          // Example: this["Batch Size"] = 50 normalizes to "batchsize" and records "50", which the
          // ConnectionString getter later appends as ("batchsize", "50").
          UndocumentedProperties.Add(key, Convert.ToString(value));
        }
        return true;
      }

      // A false result makes the indexer setter throw ArgumentException.
      return false;
    }

    /// <summary>
    /// Matches one or more whitespace characters and is shared by every instance; it is used only
    /// for the Replace calls that normalize keywords.
    /// </summary>
    static Regex regex = new Regex("\\s+");

    #endregion
  }
}
