using System;
using System.IO;
using System.Collections.Generic;
using System.Reflection;

using System.Configuration;


using System.Security.Cryptography;

namespace Licensing {
  /// <summary>
  /// Static descriptor for the Hive provider: identity strings, query capabilities, the names of
  /// password-bearing settings and the connection-setting catalogue. Nothing is instantiated; every
  /// member is static.
  /// </summary>
  internal sealed class ProviderInfo {
    /// <summary>
    /// These identity values are public, non-readonly static fields, so any code in the assembly
    /// can reassign them at run time. Readers see whatever was last written.
    /// </summary>
    public static String BuildNumber = "7118";
    public static String DataSourceName = "Apache Hive";
    public static String ProductCode = "FIREA";
    public static String InvariantName = "System.Data.CData.ApacheHive";
    public static String FrameworkLabel = "ADO.NET Provider .NET 4.0";
    /// <summary>
    /// GetInfoValue answers "Version" with its own copy of this literal rather than reading this
    /// field, so the two must be changed together.
    /// </summary>
    public static String ProductVersion = "19.0.7118.0";
    public static String ProductTitle = "CData ADO.NET Provider for Apache Hive 2019";
    /// <summary>
    /// Only GetSupportedFeatures takes this lock; the other lazily built member does not use it.
    /// </summary>
    private static object SyncRoot = new Object();
    private static string[] operators;
    private static string supportedFeatures;
    public static bool IsEnabled = true;
    /// <summary>
    /// Builds the feature string once under SyncRoot, then returns the same instance. The list ends
    /// with a comma, so splitting it on ',' yields an empty final element that callers must ignore
    /// or drop.
    /// </summary>
    public static string GetSupportedFeatures() {
      lock(ProviderInfo.SyncRoot) {
        if(ProviderInfo.supportedFeatures == null)
          ProviderInfo.supportedFeatures = "transactions,aggs,count,countdistinct,having,orderby,limit,like,distinct,groupby,jsonextract,xmlextract,select,joins,innerjoins,outerjoins,subqueries,";
        return ProviderInfo.supportedFeatures;
      }
    }
    /// <summary>
    /// Fills the cache on first call and afterwards returns that same array. Every caller shares
    /// one instance, so writing into the returned array changes what all later callers see.
    /// </summary>
    public static string[] GetOperators() {
      if(ProviderInfo.operators == null) {
        List<string> results = new List<string>();
        results.Add("=");
        results.Add(">");
        results.Add("<");
        results.Add(">=");
        results.Add("<=");
        results.Add("<>");
        results.Add("!=");
        results.Add("LIKE");
        results.Add("IN");
        // "NOT IN" is a two-word operator with an embedded space. Code that tokenises on
        // whitespace sees two tokens, not one.
        results.Add("NOT IN");
        results.Add("AND");
        results.Add("OR");
        ProviderInfo.operators = results.ToArray();
      }
      return ProviderInfo.operators;
    }
    /// <summary>
    /// Builds a new array on every call, so callers may alter their copy freely. Each name must
    /// match a PropName in GetConnectionPropertyMetadata exactly, or that setting is not reported
    /// as sensitive.
    /// </summary>
    public static string[] GetSensitivePropertyNames() {
      List<string> res = new List<string>();
      res.Add("FirewallPassword");
      res.Add("Password");
      res.Add("ProxyPassword");
      return res.ToArray();
    }

    /// <summary>
    /// Keys are tested in the order written and the first match returns, so moving a test only
    /// matters if two keys can match the same input. An unrecognised key returns null.
    /// </summary>
    public static string GetInfoValue(string s) {
      if (ExpressionUtil.qD("Product", s)) return ProviderInfo.ProductTitle;
      // Same value as ProductVersion, written out again here; see the note on that field.
      if (ExpressionUtil.qD("Version", s)) return "19.0.7118.0";
      if (ExpressionUtil.qD("Datasource", s)) return ProviderInfo.DataSourceName;
      if (ExpressionUtil.qD("NodeId", s)) return LicenseUtil.d();
      if (ExpressionUtil.qD("HelpURL", s)) return "https://docs.example/help/FIE/ado/default.htm";
      if (ExpressionUtil.qD("License", s)) return LicenseManager2.GetLicenseSummary();
      if (ExpressionUtil.qD("Location", s)) return Assembly.GetExecutingAssembly().Location;
      if (ExpressionUtil.qD("Environment", s)) return Environment.Version.ToString();
      if (ExpressionUtil.qD("DataSyncVersion", s)) return "Enterprise";
      if (ExpressionUtil.qD("DataSyncCategory", s)) return "Source";
      // Returns an empty string rather than null, so callers can tell a known key with no value
      // apart from an unknown key.
      if (ExpressionUtil.qD("AppCfg", s)) return "";
      // Resolves to the same path as the Location setting's default in the catalogue below.
      if (ExpressionUtil.qD("DefaultLocation", s)) return ProviderInfo.GetDefaultLocation();
      // Any exception while reading the stored text is swallowed and turned into null. A caller
      // therefore cannot tell a failed read from an unknown key.
      if (ExpressionUtil.qD("SNO", s)) { try { return LicenseManager2.GetStoredLicenseText(); } catch(Exception) { return null; } }
      return null;
    }
    /// <summary>
    /// Passes straight through to LicenseManager2; nothing is cached here.
    /// </summary>
    public static LicenseInfo GetProviderSchema() {
      return LicenseManager2.GetLicenseInfo();
    }
    /// <summary>
    /// Builds the catalogue again on every call; the table is not cached. The result is whatever
    /// ConnectionPropertyTable makes of the flat array.
    /// </summary>
    public static ConnectionPropertyTable GetConnectionPropertyMetadata() {

      // Flat list in which each setting takes exactly ten consecutive entries, in this fixed
      // order: Name, Description, Type, Values, Def, Category, Required, Secret, Advanced,
      // PropName. The layout is positional. Setting k starts at index 10*k, so Auth Scheme fills
      // 0-9 and Auto Cache fills 10-19. Adding or dropping a single entry shifts every later field
      // into the wrong column. Always add or remove all ten together.
      List<string> lst = new List<string>();
      
      // Name is the spaced display label; PropName, the tenth entry, is the unspaced key. Neither
      // is derived from the other, so both must be edited by hand.
      lst.Add("Auth Scheme"); // Name
      lst.Add("The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS."); // Description
      lst.Add("string"); // Type
      // Values is a comma-separated list of allowed entries, and an empty string means free text.
      // The default below, PLAIN, is one of the listed values. Keep Def inside this list whenever
      // one is given.
      lst.Add("NOSASL,PLAIN,LDAP,KERBEROS"); // Values
      lst.Add("PLAIN"); // Def
      lst.Add("Authentication"); // Category
      // Only four settings in this catalogue are flagged Required "true": Auth Scheme, Port,
      // Server and Transport Mode.
      lst.Add("true"); // Required
      // The Secret column is empty for every setting here. The password-bearing settings are named
      // separately in GetSensitivePropertyNames.
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("AuthScheme"); // PropName
      
      lst.Add("Auto Cache"); // Name
      // The description's " ." spacing appears wherever another property is named, as with
      // CacheProvider. The text is passed through unchanged, so it stays as written.
      lst.Add("Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider ."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("false"); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("AutoCache"); // PropName

      lst.Add("Cache Connection"); // Name
      // Combined with CacheProvider, this setting takes precedence over CacheLocation, as the
      // description states.
      lst.Add("The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("CacheConnection"); // PropName

      lst.Add("Cache Location"); // Name
      lst.Add("Specifies the path to the cache when caching to a file."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // This default is the parent folder of the Location setting's default, which adds
      // "\\Schema". The doubled backslashes are C# escapes for a single separator.
      lst.Add("%APPDATA%\\CData\\ApacheHive Data Provider"); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("CacheLocation"); // PropName

      lst.Add("Cache Metadata"); // Name
      lst.Add("This property determines whether or not to cache the table metadata to a file store."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("false"); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("CacheMetadata"); // PropName

      lst.Add("Cache Provider"); // Name
      lst.Add("The name of the provider to be used to cache data."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("CacheProvider"); // PropName

      lst.Add("Cache Tolerance"); // Name
      lst.Add("The tolerance for stale data in the cache specified in seconds when using AutoCache ."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // Held as the text "600" although it counts seconds. Every numeric setting in this catalogue
      // is typed "string".
      lst.Add("600"); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("CacheTolerance"); // PropName

      lst.Add("Connection Life Time"); // Name
      lst.Add("The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // The default "0" is stored as text like the other numbers.
      lst.Add("0"); // Def
      // An empty Category leaves the setting with no group.
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ConnectionLifeTime"); // PropName

      lst.Add("Database"); // Name
      lst.Add("The name of the Hive database to use by default."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Database"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Database"); // PropName

      lst.Add("Failover Hosts"); // Name
      lst.Add("This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port ."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FailoverHosts"); // PropName

      lst.Add("Firewall Password"); // Name
      lst.Add("A password used to authenticate to a proxy-based firewall."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Firewall"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FirewallPassword"); // PropName

      lst.Add("Firewall Port"); // Name
      lst.Add("The TCP port for a proxy-based firewall."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Firewall"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FirewallPort"); // PropName

      lst.Add("Firewall Server"); // Name
      lst.Add("The name or IP address of a proxy-based firewall."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Firewall"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FirewallServer"); // PropName

      lst.Add("Firewall Type"); // Name
      lst.Add("The protocol used by a proxy-based firewall."); // Description
      lst.Add("string"); // Type
      lst.Add("NONE,TUNNEL,SOCKS4,SOCKS5"); // Values
      lst.Add("NONE"); // Def
      lst.Add("Firewall"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FirewallType"); // PropName

      lst.Add("Firewall User"); // Name
      lst.Add("The user name to use to authenticate with a proxy-based firewall."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Firewall"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("FirewallUser"); // PropName

      lst.Add("HTTP Path"); // Name
      lst.Add("The path component of the URL endpoint when using HTTP TransportMode."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // Only meaningful when TransportMode is HTTP; the default there is BINARY.
      lst.Add("cliservice"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("HTTPPath"); // PropName

      lst.Add("Kerberos KDC"); // Name
      lst.Add("The Kerberos Key Distribution Center (KDC) service used to authenticate the user."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Kerberos"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("KerberosKDC"); // PropName

      lst.Add("Kerberos Keytab File"); // Name
      lst.Add("The Keytab file containing your pairs of Kerberos principals and encrypted keys."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Kerberos"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("KerberosKeytabFile"); // PropName

      lst.Add("Kerberos Realm"); // Name
      lst.Add("The Kerberos Realm used to authenticate the user with."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Kerberos"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("KerberosRealm"); // PropName

      lst.Add("Kerberos SPN"); // Name
      lst.Add("The Service Principal Name for the Kerberos Domain Controller."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Kerberos"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("KerberosSPN"); // PropName

      lst.Add("Location"); // Name
      lst.Add("A path to the directory that contains the schema files defining tables, views, and stored procedures."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // Must stay equal to the string returned by GetDefaultLocation. If they differ, the
      // "DefaultLocation" info key and the catalogue disagree.
      lst.Add("%APPDATA%\\CData\\ApacheHive Data Provider\\Schema"); // Def
      lst.Add("Schema"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Location"); // PropName

      lst.Add("Logfile"); // Name
      lst.Add("A path to the log file."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Logging"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Logfile"); // PropName

      lst.Add("Max Log File Size"); // Name
      // The size is given as text with units, such as "100MB" or "10 MB", not as a plain byte
      // count.
      lst.Add("A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("100MB"); // Def
      lst.Add("Logging"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("MaxLogFileSize"); // PropName

      lst.Add("Max Rows"); // Name
      lst.Add("Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      // The default "-1" is stored as text.
      lst.Add("-1"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("MaxRows"); // PropName

      lst.Add("Offline"); // Name
      lst.Add("Use offline mode to get the data from the cache instead of the live source."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("false"); // Def
      lst.Add("Caching"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Offline"); // PropName

      lst.Add("Other"); // Name
      // Catch-all setting with no listed values; its contents are not described further here.
      lst.Add("These hidden properties are used only in specific use cases."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Other"); // PropName

      lst.Add("Page Size"); // Name
      lst.Add("The number of results to return per request from Hive."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("10000"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PageSize"); // PropName

      lst.Add("Password"); // Name
      lst.Add("The password used to authenticate with Hive."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Authentication"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Password"); // PropName

      lst.Add("Pool Idle Timeout"); // Name
      lst.Add("The allowed idle time for a connection before it is closed."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PoolIdleTimeout"); // PropName

      lst.Add("Pool Max Size"); // Name
      lst.Add("The maximum connections in the pool."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("100"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PoolMaxSize"); // PropName

      lst.Add("Pool Min Size"); // Name
      lst.Add("The minimum number of connections in the pool."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("1"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PoolMinSize"); // PropName

      lst.Add("Pool Wait Time"); // Name
      lst.Add("The max seconds to wait for an available connection."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PoolWaitTime"); // PropName

      // Required and defaulting to "10000". The same text is also the PageSize default, but the
      // two are unrelated settings.
      lst.Add("Port"); // Name
      lst.Add("The port for the connection to the HiveServer2 instance."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("10000"); // Def
      lst.Add("Authentication"); // Category
      lst.Add("true"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Port"); // PropName

      lst.Add("Protocol Version"); // Name
      lst.Add("The Protocol Version used to authenticate with Hive."); // Description
      lst.Add("string"); // Type
      // Eleven allowed versions written out one by one, "1" to "11", with "1" as the default. A
      // new version must be appended here to become selectable.
      lst.Add("1,2,3,4,5,6,7,8,9,10,11"); // Values
      lst.Add("1"); // Def
      lst.Add("Authentication"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProtocolVersion"); // PropName

      lst.Add("Proxy Auth Scheme"); // Name
      lst.Add("The authentication type to use to authenticate to the ProxyServer proxy."); // Description
      lst.Add("string"); // Type
      // NONE is one of the allowed schemes, but the default is BASIC.
      lst.Add("BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY"); // Values
      lst.Add("BASIC"); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyAuthScheme"); // PropName

      lst.Add("Proxy Auto Detect"); // Name
      lst.Add("This indicates whether to use the system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This takes precedence over other proxy settings."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      // Boolean defaults are written with mixed casing across the catalogue ("True", "False",
      // "true", "false"). Any consumer comparing them must ignore case.
      lst.Add("True"); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyAutoDetect"); // PropName

      lst.Add("Proxy Exceptions"); // Name
      // Per the description, entries are separated by semicolons, not the commas used in the
      // Values column.
      lst.Add("A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer ."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyExceptions"); // PropName

      lst.Add("Proxy Password"); // Name
      lst.Add("A password to be used to authenticate to the ProxyServer proxy."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyPassword"); // PropName

      lst.Add("Proxy Port"); // Name
      lst.Add("The TCP port the ProxyServer proxy is running on."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("80"); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyPort"); // PropName

      lst.Add("Proxy Server"); // Name
      lst.Add("The hostname or IP address of a proxy to route HTTP traffic through."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyServer"); // PropName

      lst.Add("Proxy SSL Type"); // Name
      lst.Add("The SSL type to use when connecting to the ProxyServer proxy."); // Description
      lst.Add("string"); // Type
      lst.Add("AUTO,ALWAYS,NEVER,TUNNEL"); // Values
      lst.Add("AUTO"); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxySSLType"); // PropName

      lst.Add("Proxy User"); // Name
      lst.Add("A user name to be used to authenticate to the ProxyServer proxy."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Proxy"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ProxyUser"); // PropName

      lst.Add("Pseudo Columns"); // Name
      lst.Add("This property indicates whether or not to include pseudo columns as columns to the table."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("PseudoColumns"); // PropName

      lst.Add("Query Passthrough"); // Name
      lst.Add("This option passes the query to Hive as-is."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("QueryPassthrough"); // PropName

      lst.Add("Readonly"); // Name
      lst.Add("You can use this property to enforce read-only access to Apache Hive from the provider."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("false"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Readonly"); // PropName

      // Catalogued like any other setting, with no Required, Secret or Advanced flag set.
      lst.Add("RTK"); // Name
      lst.Add("The runtime key used for licensing."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("RTK"); // PropName

      lst.Add("Server"); // Name
      lst.Add("The host name or IP address of the server hosting HiveServer2."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Authentication"); // Category
      lst.Add("true"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Server"); // PropName

      lst.Add("Server Configurations"); // Name
      lst.Add("A name-value list of server configuration variables to override the server defaults."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ServerConfigurations"); // PropName

      lst.Add("SSL Server Cert"); // Name
      lst.Add("The certificate to be accepted from the server when connecting using TLS/SSL."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("SSLServerCert"); // PropName

      lst.Add("Support Enhanced SQL"); // Name
      lst.Add("This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("true"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("SupportEnhancedSQL"); // PropName

      lst.Add("Tables"); // Name
      lst.Add("This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Schema"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Tables"); // PropName

      lst.Add("Timeout"); // Name
      lst.Add("The value in seconds until the timeout error is thrown, canceling the operation."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("60"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Timeout"); // PropName

      // Allowed values BINARY and HTTP; HTTPPath above applies only to HTTP.
      lst.Add("Transport Mode"); // Name
      lst.Add("The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP."); // Description
      lst.Add("string"); // Type
      lst.Add("BINARY,HTTP"); // Values
      lst.Add("BINARY"); // Def
      lst.Add("Authentication"); // Category
      lst.Add("true"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("TransportMode"); // PropName

      lst.Add("Use Connection Pooling"); // Name
      lst.Add("This property enables connection pooling."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("UseConnectionPooling"); // PropName

      lst.Add("User"); // Name
      lst.Add("The username used to authenticate with Hive."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Authentication"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("User"); // PropName

      lst.Add("Use Show Databases Query"); // Name
      lst.Add("This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("UseShowDatabasesQuery"); // PropName

      lst.Add("Use Show Tables Query"); // Name
      lst.Add("This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("UseShowTablesQuery"); // PropName

      lst.Add("Use SSL"); // Name
      lst.Add("Specifies whether to use SSL Encryption when connecting to Hive."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("UseSSL"); // PropName

      lst.Add("Use Zookeeper Discovery"); // Name
      lst.Add("Specifies whether to use ZooKeeper Service Discovery."); // Description
      lst.Add("bool"); // Type
      lst.Add(""); // Values
      lst.Add("False"); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("UseZookeeperDiscovery"); // PropName

      lst.Add("Verbosity"); // Name
      lst.Add("The verbosity level that determines the amount of detail included in the log file."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add("1"); // Def
      lst.Add("Logging"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Verbosity"); // PropName

      lst.Add("Views"); // Name
      lst.Add("Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add("Schema"); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("Views"); // PropName

      lst.Add("Zookeeper Namespace"); // Name
      lst.Add("The namespace configured on ZooKeeper for the Hive Server 2 znodes."); // Description
      lst.Add("string"); // Type
      lst.Add(""); // Values
      lst.Add(""); // Def
      lst.Add(""); // Category
      lst.Add("false"); // Required
      lst.Add(""); // Secret
      lst.Add("false"); // Advanced
      lst.Add("ZookeeperNamespace"); // PropName

      // Receives the flat array, which holds ten entries for each setting, in the column order
      // noted where the list is created.
      ConnectionPropertyTable res = new ConnectionPropertyTable(lst.ToArray());



      return res;
    }

    /// <summary>
    /// Returns the literal that also appears as the Location default in the catalogue; keep both
    /// identical.
    /// </summary>
    private static string GetDefaultLocation() {
      string s = "%APPDATA%\\CData\\ApacheHive Data Provider\\Schema";
      return s;
    }
  }

}
