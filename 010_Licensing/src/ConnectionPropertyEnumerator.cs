/*
 * Serves descriptive metadata about named connection properties, one row at a time, from one of
 * four built-in string tables chosen by a provider key when the object is built. Each row is
 * eleven consecutive strings in a flat array, and one integer cursor holds the index where the
 * current row starts. MoveNext asks FindNext for the next acceptable row start and commits it only
 * on success; the getters and Current then read fields at fixed offsets from that cursor. Unless
 * hidden rows are requested, FindNext skips any row whose offset-8 string is not exactly "true".
 * Callers construct an instance, call MoveNext until it returns false, and read fields only after
 * a true result.
 */
using System;
using System.Collections;

namespace Licensing
{
   /// <summary>
   /// Implements the non-generic IEnumerator over flat string arrays instead of row objects, so the
   /// whole row layout lives in offsets. The property name is at 0, the display name at 1, the
   /// default value at 2, a comma-separated list of accepted values at 3 and the description at 4.
   /// Flags and labels follow at 5 to 10, as the getters below read them. The cursor is plain
   /// instance state, so two loops sharing one instance move the same cursor and see each other's
   /// progress.
   /// </summary>
   internal class ConnectionPropertyEnumerator : IEnumerator
   {
      /// <summary>
      /// Table selected by the key "ado". Every row in this table carries "true" at offset 8, so
      /// FindNext accepts each row whether or not includeHidden is set. It is also the only one of
      /// the four tables whose CacheLocation and Location rows have non-empty defaults, both built
      /// from an %APPDATA% folder path. ConnectionLifeTime and UseConnectionPooling appear only in
      /// this table.
      /// </summary>
      internal readonly string[] DefaultPropertyTable;
      /// <summary>
      /// Table selected by the key "cloudhub". It opens with a block of rows that carry "true" at
      /// offset 8 and full descriptions, ending at ZookeeperNamespace. Only rows with "false" at
      /// offset 8 and empty descriptions follow. That ordering means a filtered walk returns the
      /// leading block in table order. It then scans the rest without finding a match and ends with
      /// MoveNext returning false.
      /// </summary>
      internal readonly string[] ExtendedPropertyTable;
      /// <summary>
      /// Table selected by the key "apiserver". Its leading block of rows flagged "true" keeps the
      /// caching, firewall, proxy, logging and schema rows with descriptions. It has no
      /// CacheConnection, CacheProvider, ConnectionLifeTime or pool rows at all, in either block.
      /// After ZookeeperNamespace comes a run of "false"-flagged rows starting at
      /// AllowReadOnlyColumnsInUpdate, the same run that also closes the cloudhub and datasync
      /// tables.
      /// </summary>
      internal readonly string[] LegacyPropertyTable;
      /// <summary>
      /// Table selected by the key "datasync". Its leading "true" block is the cloudhub one plus
      /// the firewall, proxy, Location, Other, SSLServerCert, Tables and Views rows. The caching,
      /// logging, pool, Offline, Readonly, RTK and Verbosity rows sit in the trailing "false" block
      /// with empty descriptions instead.
      /// </summary>
      internal readonly string[] FullPropertyTable;
      /// <summary>
      /// Holds the provider key exactly as passed, in its original case. The lookup in the
      /// constructor works on a lower-cased copy.
      /// </summary>
      private string providerName;
      /// <summary>
      /// Index of the first string of the current row, so after a successful MoveNext it is 0 or a
      /// multiple of 11. The start value -11 is one row width before index 0, so the first step of
      /// +11 in FindNext lands on the first row.
      /// </summary>
      private int position;
      /// <summary>
      /// Row start found by FindNext, kept apart from position so that a failed search never
      /// disturbs the row the caller is reading. MoveNext copies it into position only when
      /// FindNext returns true.
      /// </summary>
      private int nextPosition;
      /// <summary>
      /// The one table this instance walks, or null when the provider is null or matches none of
      /// the four keys. With null, MoveNext returns false, while Current and the getters would
      /// throw NullReferenceException because they index it unconditionally.
      /// </summary>
      private readonly string[] table = null;
      /// <summary>
      /// When true, FindNext accepts the next row whatever its offset-8 flag says. When false, only
      /// rows whose offset-8 string is exactly lowercase "true" are returned.
      /// </summary>
      private bool includeHidden;

      /// <summary>
      /// Builds all four tables on every construction, then keeps a reference to the one matching
      /// the lower-cased provider key. The four fields are readonly and internal, so other code in
      /// the assembly can read them. Readonly stops the fields being replaced after construction,
      /// but not their array elements being changed.
      /// </summary>
      public ConnectionPropertyEnumerator(string provider, bool includeHidden)
      {
         // Rows below are eleven strings each, in the offset order the getters read. A row that
         // gains or loses one string shifts every later field and misaligns all following rows. A
         // table length that is not a multiple of 11 lets FindNext pass its bound check on a
         // partial last row and then read past the end.
         this.DefaultPropertyTable = new string[]
         {
            "AuthScheme", "Auth Scheme", "PLAIN", "NOSASL,PLAIN,LDAP,KERBEROS", "The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS.", "true", "Authentication", "string", "true", "false", "false",
            "AutoCache", "Auto Cache", "false", "", "Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .", "false", "Caching", "bool", "true", "false", "false",
            "CacheConnection", "Cache Connection", "", "", "The connection string for the cache database. This property is always used in conjunction with CacheProvider . Setting both properties will override the value set for CacheLocation for caching data.", "false", "Caching", "string", "true", "false", "false",
            "CacheLocation", "Cache Location", "%APPDATA%\\EvdeFen\\ApacheHive Data Provider", "", "Specifies the path to the cache when caching to a file.", "false", "Caching", "string", "true", "false", "false",
            "CacheMetadata", "Cache Metadata", "false", "", "This property determines whether or not to cache the table metadata to a file store.", "false", "Caching", "bool", "true", "false", "false",
            "CacheProvider", "Cache Provider", "", "", "The name of the provider to be used to cache data.", "false", "Caching", "string", "true", "false", "false",
            "CacheTolerance", "Cache Tolerance", "600", "", "The tolerance for stale data in the cache specified in seconds when using AutoCache .", "false", "Caching", "string", "true", "false", "false",
            "ConnectionLifeTime", "Connection Life Time", "0", "", "The maximum lifetime of a connection in seconds. Once the time has elapsed, the connection object is disposed.", "false", "", "string", "true", "false", "false",
            "Database", "Database", "", "", "The name of the Hive database to use by default.", "false", "Database", "string", "true", "false", "false",
            "FailoverHosts", "Failover Hosts", "", "", "This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port .", "false", "", "string", "true", "false", "false",
            "FirewallPassword", "Firewall Password", "", "", "A password used to authenticate to a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "true",
            "FirewallPort", "Firewall Port", "", "", "The TCP port for a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallServer", "Firewall Server", "", "", "The name or IP address of a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallType", "Firewall Type", "NONE", "NONE,TUNNEL,SOCKS4,SOCKS5", "The protocol used by a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallUser", "Firewall User", "", "", "The user name to use to authenticate with a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "HTTPPath", "HTTP Path", "cliservice", "", "The path component of the URL endpoint when using HTTP TransportMode.", "false", "", "string", "true", "false", "false",
            "KerberosKDC", "Kerberos KDC", "", "", "The Kerberos Key Distribution Center (KDC) service used to authenticate the user.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosKeytabFile", "Kerberos Keytab File", "", "", "The Keytab file containing your pairs of Kerberos principals and encrypted keys.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosRealm", "Kerberos Realm", "", "", "The Kerberos Realm used to authenticate the user with.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosSPN", "Kerberos SPN", "", "", "The Service Principal Name for the Kerberos Domain Controller.", "false", "Kerberos", "string", "true", "false", "false",
            "Location", "Location", "%APPDATA%\\EvdeFen\\ApacheHive Data Provider\\Schema", "", "A path to the directory that contains the schema files defining tables, views, and stored procedures.", "false", "Schema", "string", "true", "false", "false",
            "Logfile", "Logfile", "", "", "A path to the log file.", "false", "Logging", "string", "true", "false", "false",
            "MaxLogFileSize", "Max Log File Size", "100MB", "", "A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.", "false", "Logging", "string", "true", "false", "false",
            "MaxRows", "Max Rows", "-1", "", "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.", "false", "", "string", "true", "false", "false",
            "Offline", "Offline", "false", "", "Use offline mode to get the data from the cache instead of the live source.", "false", "Caching", "bool", "true", "false", "false",
            "Other", "Other", "", "", "These hidden properties are used only in specific use cases.", "false", "", "string", "true", "false", "false",
            "PageSize", "Page Size", "10000", "", "The number of results to return per request from Hive.", "false", "", "string", "true", "false", "false",
            "Password", "Password", "", "", "The password used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "true",
            "PoolIdleTimeout", "Pool Idle Timeout", "", "", "The allowed idle time for a connection before it is closed.", "false", "", "string", "true", "false", "false",
            "PoolMaxSize", "Pool Max Size", "100", "", "The maximum connections in the pool.", "false", "", "string", "true", "false", "false",
            "PoolMinSize", "Pool Min Size", "1", "", "The minimum number of connections in the pool.", "false", "", "string", "true", "false", "false",
            "PoolWaitTime", "Pool Wait Time", "", "", "The max seconds to wait for an available connection.", "false", "", "string", "true", "false", "false",
            "Port", "Port", "10000", "", "The port for the connection to the HiveServer2 instance.", "true", "Authentication", "string", "true", "false", "false",
            "ProtocolVersion", "Protocol Version", "1", "1,2,3,4,5,6,7,8,9,10,11", "The Protocol Version used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "ProxyAuthScheme", "Proxy Auth Scheme", "BASIC", "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY", "The authentication type to use to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyAutoDetect", "Proxy Auto Detect", "True", "", "This indicates whether to use the system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This takes precedence over other proxy settings.", "false", "Proxy", "bool", "true", "false", "false",
            "ProxyExceptions", "Proxy Exceptions", "", "", "A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .", "false", "Proxy", "string", "true", "false", "false",
            "ProxyPassword", "Proxy Password", "", "", "A password to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "true",
            "ProxyPort", "Proxy Port", "80", "", "The TCP port the ProxyServer proxy is running on.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyServer", "Proxy Server", "", "", "The hostname or IP address of a proxy to route HTTP traffic through.", "false", "Proxy", "string", "true", "false", "false",
            "ProxySSLType", "Proxy SSL Type", "AUTO", "AUTO,ALWAYS,NEVER,TUNNEL", "The SSL type to use when connecting to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyUser", "Proxy User", "", "", "A user name to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "PseudoColumns", "Pseudo Columns", "", "", "This property indicates whether or not to include pseudo columns as columns to the table.", "false", "", "string", "true", "false", "false",
            "QueryPassthrough", "Query Passthrough", "False", "", "This option passes the query to Hive as-is.", "false", "", "bool", "true", "false", "false",
            "Readonly", "Readonly", "false", "", "You can use this property to enforce read-only access to Apache Hive from the provider.", "false", "", "bool", "true", "false", "false",
            "RTK", "RTK", "", "", "The runtime key used for licensing.", "false", "", "string", "true", "false", "false",
            "Server", "Server", "", "", "The host name or IP address of the server hosting HiveServer2.", "true", "Authentication", "string", "true", "false", "false",
            "ServerConfigurations", "Server Configurations", "", "", "A name-value list of server configuration variables to override the server defaults.", "false", "", "string", "true", "false", "false",
            "SSLServerCert", "SSL Server Cert", "", "", "The certificate to be accepted from the server when connecting using TLS/SSL.", "false", "", "string", "true", "false", "false",
            "SupportEnhancedSQL", "Support Enhanced SQL", "true", "", "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.", "false", "", "bool", "true", "false", "false",
            "Tables", "Tables", "", "", "This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.", "false", "Schema", "string", "true", "false", "false",
            "Timeout", "Timeout", "60", "", "The value in seconds until the timeout error is thrown, canceling the operation.", "false", "", "string", "true", "false", "false",
            "TransportMode", "Transport Mode", "BINARY", "BINARY,HTTP", "The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP.", "true", "Authentication", "string", "true", "false", "false",
            "UseConnectionPooling", "Use Connection Pooling", "False", "", "This property enables connection pooling.", "false", "", "bool", "true", "false", "false",
            "User", "User", "", "", "The username used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "UseShowDatabasesQuery", "Use Show Databases Query", "False", "", "This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseShowTablesQuery", "Use Show Tables Query", "False", "", "This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseSSL", "Use SSL", "False", "", "Specifies whether to use SSL Encryption when connecting to Hive.", "false", "", "bool", "true", "false", "false",
            "UseZookeeperDiscovery", "Use Zookeeper Discovery", "False", "", "Specifies whether to use ZooKeeper Service Discovery.", "false", "", "bool", "true", "false", "false",
            "Verbosity", "Verbosity", "1", "", "The verbosity level that determines the amount of detail included in the log file.", "false", "Logging", "string", "true", "false", "false",
            "Views", "Views", "", "", "Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.", "false", "Schema", "string", "true", "false", "false",
            "ZookeeperNamespace", "Zookeeper Namespace", "", "", "The namespace configured on ZooKeeper for the Hive Server 2 znodes.", "false", "", "string", "true", "false", "false"
         };
         // Fields 5, 8, 9 and 10 of each row are lowercase "true"/"false" text, not booleans.
         // FindNext compares offset 8 by exact, case-sensitive match, so a row written with "True"
         // there would be skipped by a filtered walk. Default values at offset 2, such as "True"
         // or "False", are only returned by this class and never compared.
         this.ExtendedPropertyTable = new string[]
         {
            "AuthScheme", "Auth Scheme", "PLAIN", "NOSASL,PLAIN,LDAP,KERBEROS", "The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS.", "true", "Authentication", "string", "true", "false", "false",
            "Database", "Database", "", "", "The name of the Hive database to use by default.", "false", "Database", "string", "true", "false", "false",
            "FailoverHosts", "Failover Hosts", "", "", "This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port .", "false", "", "string", "true", "false", "false",
            "HTTPPath", "HTTP Path", "cliservice", "", "The path component of the URL endpoint when using HTTP TransportMode.", "false", "", "string", "true", "false", "false",
            "KerberosKDC", "Kerberos KDC", "", "", "The Kerberos Key Distribution Center (KDC) service used to authenticate the user.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosKeytabFile", "Kerberos Keytab File", "", "", "The Keytab file containing your pairs of Kerberos principals and encrypted keys.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosRealm", "Kerberos Realm", "", "", "The Kerberos Realm used to authenticate the user with.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosSPN", "Kerberos SPN", "", "", "The Service Principal Name for the Kerberos Domain Controller.", "false", "Kerberos", "string", "true", "false", "false",
            "MaxRows", "Max Rows", "-1", "", "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.", "false", "", "string", "true", "false", "false",
            "PageSize", "Page Size", "10000", "", "The number of results to return per request from Hive.", "false", "", "string", "true", "false", "false",
            "Password", "Password", "", "", "The password used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "true",
            "Port", "Port", "10000", "", "The port for the connection to the HiveServer2 instance.", "true", "Authentication", "string", "true", "false", "false",
            "ProtocolVersion", "Protocol Version", "1", "1,2,3,4,5,6,7,8,9,10,11", "The Protocol Version used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "PseudoColumns", "Pseudo Columns", "", "", "This property indicates whether or not to include pseudo columns as columns to the table.", "false", "", "string", "true", "false", "false",
            "QueryPassthrough", "Query Passthrough", "False", "", "This option passes the query to Hive as-is.", "false", "", "bool", "true", "false", "false",
            "Server", "Server", "", "", "The host name or IP address of the server hosting HiveServer2.", "true", "Authentication", "string", "true", "false", "false",
            "ServerConfigurations", "Server Configurations", "", "", "A name-value list of server configuration variables to override the server defaults.", "false", "", "string", "true", "false", "false",
            "SupportEnhancedSQL", "Support Enhanced SQL", "true", "", "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.", "false", "", "bool", "true", "false", "false",
            "Timeout", "Timeout", "60", "", "The value in seconds until the timeout error is thrown, canceling the operation.", "false", "", "string", "true", "false", "false",
            "TransportMode", "Transport Mode", "BINARY", "BINARY,HTTP", "The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP.", "true", "Authentication", "string", "true", "false", "false",
            "User", "User", "", "", "The username used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "UseShowDatabasesQuery", "Use Show Databases Query", "False", "", "This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseShowTablesQuery", "Use Show Tables Query", "False", "", "This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseSSL", "Use SSL", "False", "", "Specifies whether to use SSL Encryption when connecting to Hive.", "false", "", "bool", "true", "false", "false",
            "UseZookeeperDiscovery", "Use Zookeeper Discovery", "False", "", "Specifies whether to use ZooKeeper Service Discovery.", "false", "", "bool", "true", "false", "false",
            "ZookeeperNamespace", "Zookeeper Namespace", "", "", "The namespace configured on ZooKeeper for the Hive Server 2 znodes.", "false", "", "string", "true", "false", "false",
            "AutoCache", "Auto Cache", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "CacheConnection", "Cache Connection", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheLocation", "Cache Location", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheMetadata", "Cache Metadata", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "CacheProvider", "Cache Provider", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheTolerance", "Cache Tolerance", "600", "", "", "false", "Caching", "string", "false", "false", "false",
            "FirewallPassword", "Firewall Password", "", "", "", "false", "Firewall", "string", "false", "false", "true",
            "FirewallPort", "Firewall Port", "", "", "", "false", "Firewall", "string", "false", "false", "false",
            "FirewallServer", "Firewall Server", "", "", "", "false", "Firewall", "string", "false", "false", "false",
            "FirewallType", "Firewall Type", "NONE", "NONE,TUNNEL,SOCKS4,SOCKS5", "", "false", "Firewall", "string", "false", "false", "false",
            "FirewallUser", "Firewall User", "", "", "", "false", "Firewall", "string", "false", "false", "false",
            "Location", "Location", "", "", "", "false", "Schema", "string", "false", "false", "false",
            "Logfile", "Logfile", "", "", "", "false", "Logging", "string", "false", "false", "false",
            "MaxLogFileSize", "Max Log File Size", "100MB", "", "", "false", "Logging", "string", "false", "false", "false",
            "Offline", "Offline", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "Other", "Other", "", "", "", "false", "", "string", "false", "false", "false",
            "PoolIdleTimeout", "Pool Idle Timeout", "", "", "", "false", "", "string", "false", "false", "false",
            "PoolMaxSize", "Pool Max Size", "100", "", "", "false", "", "string", "false", "false", "false",
            "PoolMinSize", "Pool Min Size", "1", "", "", "false", "", "string", "false", "false", "false",
            "PoolWaitTime", "Pool Wait Time", "", "", "", "false", "", "string", "false", "false", "false",
            "ProxyAuthScheme", "Proxy Auth Scheme", "BASIC", "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY", "", "false", "Proxy", "string", "false", "false", "false",
            "ProxyAutoDetect", "Proxy Auto Detect", "True", "", "", "false", "Proxy", "bool", "false", "false", "false",
            "ProxyExceptions", "Proxy Exceptions", "", "", "", "false", "Proxy", "string", "false", "false", "false",
            "ProxyPassword", "Proxy Password", "", "", "", "false", "Proxy", "string", "false", "false", "true",
            "ProxyPort", "Proxy Port", "80", "", "", "false", "Proxy", "string", "false", "false", "false",
            "ProxyServer", "Proxy Server", "", "", "", "false", "Proxy", "string", "false", "false", "false",
            "ProxySSLType", "Proxy SSL Type", "AUTO", "AUTO,ALWAYS,NEVER,TUNNEL", "", "false", "Proxy", "string", "false", "false", "false",
            "ProxyUser", "Proxy User", "", "", "", "false", "Proxy", "string", "false", "false", "false",
            "Readonly", "Readonly", "false", "", "", "false", "", "bool", "false", "false", "false",
            "RTK", "RTK", "", "", "", "false", "", "string", "false", "false", "false",
            "SSLServerCert", "SSL Server Cert", "", "", "", "false", "", "string", "false", "false", "false",
            "Tables", "Tables", "", "", "", "false", "Schema", "string", "false", "false", "false",
            "Verbosity", "Verbosity", "1", "", "", "false", "Logging", "string", "false", "false", "false",
            "Views", "Views", "", "", "", "false", "Schema", "string", "false", "false", "false",
            "AllowReadOnlyColumnsInUpdate", "Allow Read Only Columns In Update", "false", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanAsBit", "Boolean As Bit", "True", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanColumnSize", "Boolean Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "CacheCommandTimeout", "Cache Command Timeout", "300", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheOptions", "Cache Options", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheSchema", "Cache Schema", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusConnection", "Cache Status Connection", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusProvider", "Cache Status Provider", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheTransactionSize", "Cache Transaction Size", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CallbackURL", "Callback URL", "", "", "", "false", "OAuth", "string", "false", "false", "false",
            "Charset", "Charset", "", "", "", "false", "", "string", "false", "false", "false",
            "CheckPromptMode", "Check Prompt Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "Class", "Class", "", "", "", "false", "", "string", "false", "false", "false",
            "ClientCulture", "Client Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "ConnectTimeout", "Connect Timeout", "", "", "", "false", "", "string", "false", "false", "false",
            "ContentBidiFormatStr", "Content Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "ConvertDatetimeToGMT", "Convert Datetime To GMT", "", "", "", "false", "", "bool", "false", "false", "false",
            "Culture", "Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "DateStringFormat", "Date String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DateTimeStringFormat", "Date Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultColumnSize", "Default Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalPrecision", "Default Decimal Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalScale", "Default Decimal Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultTimestampScale", "Default Timestamp Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DisableTelemetry", "Disable Telemetry", "", "", "", "false", "", "string", "false", "false", "false",
            "Driver", "Driver", "", "", "", "false", "", "string", "false", "false", "false",
            "EmptyDateValue", "Empty Date Value", "", "", "", "false", "", "string", "false", "false", "false",
            "EnableLooseCriteriaEvaluation", "Enable Loose Criteria Evaluation", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnableMultipeSyncs", "Enable Multipe Syncs", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnablePowerBICriteriaModifier", "Enable Power BI Criteria Modifier", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EncAlgo", "Enc Algo", "", "", "", "false", "", "string", "false", "false", "false",
            "EncIV", "Enc IV", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKey", "Enc Key", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKeyLen", "Enc Key Len", "", "", "", "false", "", "string", "false", "false", "false",
            "ExcludeEmbeddedSchemas", "Exclude Embedded Schemas", "False", "", "", "false", "", "string", "false", "false", "false",
            "ExecuteStoredProcForSchema", "Execute Stored Proc For Schema", "True", "", "", "false", "", "string", "false", "false", "false",
            "HideConnectionStringInLog", "Hide Connection String In Log", "false", "", "", "false", "", "bool", "false", "false", "false",
            "IgnoreTypeErrors", "Ignore Type Errors", "", "", "", "false", "", "string", "false", "false", "false",
            "IgnoreTypes", "Ignore Types", "", "", "", "false", "", "string", "false", "false", "false",
            "IncludeSynonyms", "Include Synonyms", "", "", "", "false", "", "string", "false", "false", "false",
            "Jar", "Jar", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcDriverClassName", "Jdbc Driver Class Name", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcURL", "Jdbc URL", "", "", "", "false", "", "string", "false", "false", "false",
            "LogPrefix", "Log Prefix", "", "", "", "false", "Logging", "string", "false", "false", "false",
            "MaxKeyColumnSize", "Max Key Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxPrecision", "Max Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxThreads", "Max Threads", "5", "", "", "false", "", "string", "false", "false", "false",
            "MetadataBidiFormatStr", "Metadata Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "MinimumDateTime", "Minimum Date Time", "", "", "", "false", "", "bool", "false", "false", "false",
            "OAuthTokenLeaseTime", "OAuth Token Lease Time", "0", "", "", "false", "", "int", "false", "false", "false",
            "OdaDriverClass", "Oda Driver Class", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaJndiName", "Oda Jndi Name", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPassword", "Oda Password", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPropertyConfigId", "Oda Property Config Id", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaURL", "Oda URL", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaUser", "Oda User", "", "", "", "false", "", "string", "false", "false", "false",
            "OEMKey", "OEM Key", "", "", "", "false", "", "string", "false", "false", "false",
            "PreferredDateFormats", "Preferred Date Formats", "", "", "", "false", "", "string", "false", "false", "false",
            "PreloadDataLocation", "Preload Data Location", "", "", "", "false", "", "string", "false", "false", "false",
            "Prompt", "Prompt", "", "", "", "false", "", "string", "false", "false", "false",
            "QueryCache", "Query Cache", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "RemarksReporting", "Remarks Reporting", "", "", "", "false", "", "string", "false", "false", "false",
            "ReplaceInvalidDatesWithNull", "Replace Invalid Dates With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplaceInvalidTypesWithNull", "Replace Invalid Types With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplicateIgnoreDeletedErrors", "Replicate Ignore Deleted Errors", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "ReplicateInterval", "Replicate Interval", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReplicateStartDate", "Replicate Start Date", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReturnCatalog", "Return Catalog", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnSchema", "Return Schema", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnViewsAsTables", "Return Views As Tables", "", "", "", "false", "", "string", "false", "false", "false",
            "SchemaCacheDuration", "Schema Cache Duration", "3600", "", "", "false", "", "string", "false", "false", "false",
            "SelectMethod", "Select Method", "", "", "", "false", "", "string", "false", "false", "false",
            "SetBigStringTryClob", "Set Big String Try Clob", "", "", "", "false", "", "bool", "false", "false", "false",
            "SSLCert", "SSL Cert", "", "", "", "false", "", "string", "false", "false", "false",
            "SupportAccessLinkedMode", "Support Access Linked Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "ThrowsKeyNotFound", "Throws Key Not Found", "", "", "", "false", "", "bool", "false", "false", "false",
            "TimeStringFormat", "Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "TransactionAsBatch", "Transaction As Batch", "false", "", "", "false", "", "bool", "false", "false", "false",
            "URL", "URL", "", "", "", "false", "", "string", "false", "false", "false",
            "UseCacheInAccessLinkedMode", "Use Cache In Access Linked Mode", "", "", "", "false", "", "string", "false", "false", "false",
            "Username", "Username", "1", "", "", "false", "", "string", "false", "false", "false",
            "ValidateStoredProcedureParameters", "Validate Stored Procedure Parameters", "False", "", "", "false", "", "string", "false", "false", "false"
         };
         // Row order here is yield order. With includeHidden false, a walk yields AuthScheme at
         // index 0, AutoCache at 11 and CacheLocation at 22, and continues in table order through
         // ZookeeperNamespace. FindNext then scans every remaining row, finds none with "true" at
         // offset 8, and MoveNext returns false.
         this.LegacyPropertyTable = new string[]
         {
            "AuthScheme", "Auth Scheme", "PLAIN", "NOSASL,PLAIN,LDAP,KERBEROS", "The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS.", "true", "Authentication", "string", "true", "false", "false",
            "AutoCache", "Auto Cache", "false", "", "Automatically caches the results of SELECT queries into a cache database specified by either CacheLocation or both of CacheConnection and CacheProvider .", "false", "Caching", "bool", "true", "false", "false",
            "CacheLocation", "Cache Location", "", "", "Specifies the path to the cache when caching to a file.", "false", "Caching", "string", "true", "false", "false",
            "CacheMetadata", "Cache Metadata", "false", "", "This property determines whether or not to cache the table metadata to a file store.", "false", "Caching", "bool", "true", "false", "false",
            "CacheTolerance", "Cache Tolerance", "600", "", "The tolerance for stale data in the cache specified in seconds when using AutoCache .", "false", "Caching", "string", "true", "false", "false",
            "Database", "Database", "", "", "The name of the Hive database to use by default.", "false", "Database", "string", "true", "false", "false",
            "FailoverHosts", "Failover Hosts", "", "", "This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port .", "false", "", "string", "true", "false", "false",
            "FirewallPassword", "Firewall Password", "", "", "A password used to authenticate to a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "true",
            "FirewallPort", "Firewall Port", "", "", "The TCP port for a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallServer", "Firewall Server", "", "", "The name or IP address of a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallType", "Firewall Type", "NONE", "NONE,TUNNEL,SOCKS4,SOCKS5", "The protocol used by a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallUser", "Firewall User", "", "", "The user name to use to authenticate with a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "HTTPPath", "HTTP Path", "cliservice", "", "The path component of the URL endpoint when using HTTP TransportMode.", "false", "", "string", "true", "false", "false",
            "KerberosKDC", "Kerberos KDC", "", "", "The Kerberos Key Distribution Center (KDC) service used to authenticate the user.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosKeytabFile", "Kerberos Keytab File", "", "", "The Keytab file containing your pairs of Kerberos principals and encrypted keys.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosRealm", "Kerberos Realm", "", "", "The Kerberos Realm used to authenticate the user with.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosSPN", "Kerberos SPN", "", "", "The Service Principal Name for the Kerberos Domain Controller.", "false", "Kerberos", "string", "true", "false", "false",
            "Location", "Location", "", "", "A path to the directory that contains the schema files defining tables, views, and stored procedures.", "false", "Schema", "string", "true", "false", "false",
            "Logfile", "Logfile", "", "", "A path to the log file.", "false", "Logging", "string", "true", "false", "false",
            "MaxLogFileSize", "Max Log File Size", "100MB", "", "A string specifying the maximum size in bytes for a log file (for example, 10 MB). When the limit is hit, a new log is created in the same folder with the date and time appended to the end.", "false", "Logging", "string", "true", "false", "false",
            "MaxRows", "Max Rows", "-1", "", "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.", "false", "", "string", "true", "false", "false",
            "Offline", "Offline", "false", "", "Use offline mode to get the data from the cache instead of the live source.", "false", "Caching", "bool", "true", "false", "false",
            "Other", "Other", "", "", "These hidden properties are used only in specific use cases.", "false", "", "string", "true", "false", "false",
            "PageSize", "Page Size", "10000", "", "The number of results to return per request from Hive.", "false", "", "string", "true", "false", "false",
            "Password", "Password", "", "", "The password used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "true",
            "Port", "Port", "10000", "", "The port for the connection to the HiveServer2 instance.", "true", "Authentication", "string", "true", "false", "false",
            "ProtocolVersion", "Protocol Version", "1", "1,2,3,4,5,6,7,8,9,10,11", "The Protocol Version used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "ProxyAuthScheme", "Proxy Auth Scheme", "BASIC", "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY", "The authentication type to use to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyAutoDetect", "Proxy Auto Detect", "True", "", "This indicates whether to use the system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This takes precedence over other proxy settings.", "false", "Proxy", "bool", "true", "false", "false",
            "ProxyExceptions", "Proxy Exceptions", "", "", "A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .", "false", "Proxy", "string", "true", "false", "false",
            "ProxyPassword", "Proxy Password", "", "", "A password to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "true",
            "ProxyPort", "Proxy Port", "80", "", "The TCP port the ProxyServer proxy is running on.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyServer", "Proxy Server", "", "", "The hostname or IP address of a proxy to route HTTP traffic through.", "false", "Proxy", "string", "true", "false", "false",
            "ProxySSLType", "Proxy SSL Type", "AUTO", "AUTO,ALWAYS,NEVER,TUNNEL", "The SSL type to use when connecting to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyUser", "Proxy User", "", "", "A user name to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "PseudoColumns", "Pseudo Columns", "", "", "This property indicates whether or not to include pseudo columns as columns to the table.", "false", "", "string", "true", "false", "false",
            "QueryPassthrough", "Query Passthrough", "False", "", "This option passes the query to Hive as-is.", "false", "", "bool", "true", "false", "false",
            "Readonly", "Readonly", "false", "", "You can use this property to enforce read-only access to Apache Hive from the provider.", "false", "", "bool", "true", "false", "false",
            "RTK", "RTK", "", "", "The runtime key used for licensing.", "false", "", "string", "true", "false", "false",
            "Server", "Server", "", "", "The host name or IP address of the server hosting HiveServer2.", "true", "Authentication", "string", "true", "false", "false",
            "ServerConfigurations", "Server Configurations", "", "", "A name-value list of server configuration variables to override the server defaults.", "false", "", "string", "true", "false", "false",
            "SSLServerCert", "SSL Server Cert", "", "", "The certificate to be accepted from the server when connecting using TLS/SSL.", "false", "", "string", "true", "false", "false",
            "SupportEnhancedSQL", "Support Enhanced SQL", "true", "", "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.", "false", "", "bool", "true", "false", "false",
            "Tables", "Tables", "", "", "This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.", "false", "Schema", "string", "true", "false", "false",
            "Timeout", "Timeout", "60", "", "The value in seconds until the timeout error is thrown, canceling the operation.", "false", "", "string", "true", "false", "false",
            "TransportMode", "Transport Mode", "BINARY", "BINARY,HTTP", "The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP.", "true", "Authentication", "string", "true", "false", "false",
            "User", "User", "", "", "The username used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "UseShowDatabasesQuery", "Use Show Databases Query", "False", "", "This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseShowTablesQuery", "Use Show Tables Query", "False", "", "This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseSSL", "Use SSL", "False", "", "Specifies whether to use SSL Encryption when connecting to Hive.", "false", "", "bool", "true", "false", "false",
            "UseZookeeperDiscovery", "Use Zookeeper Discovery", "False", "", "Specifies whether to use ZooKeeper Service Discovery.", "false", "", "bool", "true", "false", "false",
            "Verbosity", "Verbosity", "1", "", "The verbosity level that determines the amount of detail included in the log file.", "false", "Logging", "string", "true", "false", "false",
            "Views", "Views", "", "", "Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.", "false", "Schema", "string", "true", "false", "false",
            "ZookeeperNamespace", "Zookeeper Namespace", "", "", "The namespace configured on ZooKeeper for the Hive Server 2 znodes.", "false", "", "string", "true", "false", "false",
            "AllowReadOnlyColumnsInUpdate", "Allow Read Only Columns In Update", "false", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanAsBit", "Boolean As Bit", "True", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanColumnSize", "Boolean Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "CacheCommandTimeout", "Cache Command Timeout", "300", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheOptions", "Cache Options", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheSchema", "Cache Schema", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusConnection", "Cache Status Connection", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusProvider", "Cache Status Provider", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheTransactionSize", "Cache Transaction Size", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CallbackURL", "Callback URL", "", "", "", "false", "OAuth", "string", "false", "false", "false",
            "Charset", "Charset", "", "", "", "false", "", "string", "false", "false", "false",
            "CheckPromptMode", "Check Prompt Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "Class", "Class", "", "", "", "false", "", "string", "false", "false", "false",
            "ClientCulture", "Client Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "ConnectTimeout", "Connect Timeout", "", "", "", "false", "", "string", "false", "false", "false",
            "ContentBidiFormatStr", "Content Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "ConvertDatetimeToGMT", "Convert Datetime To GMT", "", "", "", "false", "", "bool", "false", "false", "false",
            "Culture", "Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "DateStringFormat", "Date String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DateTimeStringFormat", "Date Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultColumnSize", "Default Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalPrecision", "Default Decimal Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalScale", "Default Decimal Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultTimestampScale", "Default Timestamp Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DisableTelemetry", "Disable Telemetry", "", "", "", "false", "", "string", "false", "false", "false",
            "Driver", "Driver", "", "", "", "false", "", "string", "false", "false", "false",
            "EmptyDateValue", "Empty Date Value", "", "", "", "false", "", "string", "false", "false", "false",
            "EnableLooseCriteriaEvaluation", "Enable Loose Criteria Evaluation", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnableMultipeSyncs", "Enable Multipe Syncs", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnablePowerBICriteriaModifier", "Enable Power BI Criteria Modifier", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EncAlgo", "Enc Algo", "", "", "", "false", "", "string", "false", "false", "false",
            "EncIV", "Enc IV", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKey", "Enc Key", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKeyLen", "Enc Key Len", "", "", "", "false", "", "string", "false", "false", "false",
            "ExcludeEmbeddedSchemas", "Exclude Embedded Schemas", "False", "", "", "false", "", "string", "false", "false", "false",
            "ExecuteStoredProcForSchema", "Execute Stored Proc For Schema", "True", "", "", "false", "", "string", "false", "false", "false",
            "HideConnectionStringInLog", "Hide Connection String In Log", "false", "", "", "false", "", "bool", "false", "false", "false",
            "IgnoreTypeErrors", "Ignore Type Errors", "", "", "", "false", "", "string", "false", "false", "false",
            "IgnoreTypes", "Ignore Types", "", "", "", "false", "", "string", "false", "false", "false",
            "IncludeSynonyms", "Include Synonyms", "", "", "", "false", "", "string", "false", "false", "false",
            "Jar", "Jar", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcDriverClassName", "Jdbc Driver Class Name", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcURL", "Jdbc URL", "", "", "", "false", "", "string", "false", "false", "false",
            "LogPrefix", "Log Prefix", "", "", "", "false", "Logging", "string", "false", "false", "false",
            "MaxKeyColumnSize", "Max Key Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxPrecision", "Max Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxThreads", "Max Threads", "5", "", "", "false", "", "string", "false", "false", "false",
            "MetadataBidiFormatStr", "Metadata Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "MinimumDateTime", "Minimum Date Time", "", "", "", "false", "", "bool", "false", "false", "false",
            "OAuthTokenLeaseTime", "OAuth Token Lease Time", "0", "", "", "false", "", "int", "false", "false", "false",
            "OdaDriverClass", "Oda Driver Class", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaJndiName", "Oda Jndi Name", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPassword", "Oda Password", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPropertyConfigId", "Oda Property Config Id", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaURL", "Oda URL", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaUser", "Oda User", "", "", "", "false", "", "string", "false", "false", "false",
            "OEMKey", "OEM Key", "", "", "", "false", "", "string", "false", "false", "false",
            "PreferredDateFormats", "Preferred Date Formats", "", "", "", "false", "", "string", "false", "false", "false",
            "PreloadDataLocation", "Preload Data Location", "", "", "", "false", "", "string", "false", "false", "false",
            "Prompt", "Prompt", "", "", "", "false", "", "string", "false", "false", "false",
            "QueryCache", "Query Cache", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "RemarksReporting", "Remarks Reporting", "", "", "", "false", "", "string", "false", "false", "false",
            "ReplaceInvalidDatesWithNull", "Replace Invalid Dates With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplaceInvalidTypesWithNull", "Replace Invalid Types With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplicateIgnoreDeletedErrors", "Replicate Ignore Deleted Errors", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "ReplicateInterval", "Replicate Interval", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReplicateStartDate", "Replicate Start Date", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReturnCatalog", "Return Catalog", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnSchema", "Return Schema", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnViewsAsTables", "Return Views As Tables", "", "", "", "false", "", "string", "false", "false", "false",
            "SchemaCacheDuration", "Schema Cache Duration", "3600", "", "", "false", "", "string", "false", "false", "false",
            "SelectMethod", "Select Method", "", "", "", "false", "", "string", "false", "false", "false",
            "SetBigStringTryClob", "Set Big String Try Clob", "", "", "", "false", "", "bool", "false", "false", "false",
            "SSLCert", "SSL Cert", "", "", "", "false", "", "string", "false", "false", "false",
            "SupportAccessLinkedMode", "Support Access Linked Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "ThrowsKeyNotFound", "Throws Key Not Found", "", "", "", "false", "", "bool", "false", "false", "false",
            "TimeStringFormat", "Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "TransactionAsBatch", "Transaction As Batch", "false", "", "", "false", "", "bool", "false", "false", "false",
            "URL", "URL", "", "", "", "false", "", "string", "false", "false", "false",
            "UseCacheInAccessLinkedMode", "Use Cache In Access Linked Mode", "", "", "", "false", "", "string", "false", "false", "false",
            "Username", "Username", "1", "", "", "false", "", "string", "false", "false", "false",
            "ValidateStoredProcedureParameters", "Validate Stored Procedure Parameters", "False", "", "", "false", "", "string", "false", "false", "false"
         };
         // Because yield order is table order, moving a row between the leading "true" block and
         // the trailing "false" block changes whether a filtered walk returns it. It also changes
         // how many rows that walk scans before it stops. A "false"-flagged row placed between
         // visible rows would simply be stepped over.
         this.FullPropertyTable = new string[]
         {
            "AuthScheme", "Auth Scheme", "PLAIN", "NOSASL,PLAIN,LDAP,KERBEROS", "The authentication scheme used. Accepted entries are PLAIN, LDAP, NOSASL, and KERBEROS.", "true", "Authentication", "string", "true", "false", "false",
            "Database", "Database", "", "", "The name of the Hive database to use by default.", "false", "Database", "string", "true", "false", "false",
            "FailoverHosts", "Failover Hosts", "", "", "This property allows you to specify a list of failover hosts in addition to the one configured in Server and Port .", "false", "", "string", "true", "false", "false",
            "FirewallPassword", "Firewall Password", "", "", "A password used to authenticate to a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "true",
            "FirewallPort", "Firewall Port", "", "", "The TCP port for a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallServer", "Firewall Server", "", "", "The name or IP address of a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallType", "Firewall Type", "NONE", "NONE,TUNNEL,SOCKS4,SOCKS5", "The protocol used by a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "FirewallUser", "Firewall User", "", "", "The user name to use to authenticate with a proxy-based firewall.", "false", "Firewall", "string", "true", "false", "false",
            "HTTPPath", "HTTP Path", "cliservice", "", "The path component of the URL endpoint when using HTTP TransportMode.", "false", "", "string", "true", "false", "false",
            "KerberosKDC", "Kerberos KDC", "", "", "The Kerberos Key Distribution Center (KDC) service used to authenticate the user.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosKeytabFile", "Kerberos Keytab File", "", "", "The Keytab file containing your pairs of Kerberos principals and encrypted keys.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosRealm", "Kerberos Realm", "", "", "The Kerberos Realm used to authenticate the user with.", "false", "Kerberos", "string", "true", "false", "false",
            "KerberosSPN", "Kerberos SPN", "", "", "The Service Principal Name for the Kerberos Domain Controller.", "false", "Kerberos", "string", "true", "false", "false",
            "Location", "Location", "", "", "A path to the directory that contains the schema files defining tables, views, and stored procedures.", "false", "Schema", "string", "true", "false", "false",
            "MaxRows", "Max Rows", "-1", "", "Limits the number of rows returned rows when no aggregation or group by is used in the query. This helps avoid performance issues at design time.", "false", "", "string", "true", "false", "false",
            "Other", "Other", "", "", "These hidden properties are used only in specific use cases.", "false", "", "string", "true", "false", "false",
            "PageSize", "Page Size", "10000", "", "The number of results to return per request from Hive.", "false", "", "string", "true", "false", "false",
            "Password", "Password", "", "", "The password used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "true",
            "Port", "Port", "10000", "", "The port for the connection to the HiveServer2 instance.", "true", "Authentication", "string", "true", "false", "false",
            "ProtocolVersion", "Protocol Version", "1", "1,2,3,4,5,6,7,8,9,10,11", "The Protocol Version used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "ProxyAuthScheme", "Proxy Auth Scheme", "BASIC", "BASIC,DIGEST,NONE,NEGOTIATE,NTLM,PROPRIETARY", "The authentication type to use to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyAutoDetect", "Proxy Auto Detect", "True", "", "This indicates whether to use the system proxy settings or not. Set ProxyAutoDetect to FALSE to use custom proxy settings. This takes precedence over other proxy settings.", "false", "Proxy", "bool", "true", "false", "false",
            "ProxyExceptions", "Proxy Exceptions", "", "", "A semicolon separated list of hosts or IPs that are exempt from connecting through the ProxyServer .", "false", "Proxy", "string", "true", "false", "false",
            "ProxyPassword", "Proxy Password", "", "", "A password to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "true",
            "ProxyPort", "Proxy Port", "80", "", "The TCP port the ProxyServer proxy is running on.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyServer", "Proxy Server", "", "", "The hostname or IP address of a proxy to route HTTP traffic through.", "false", "Proxy", "string", "true", "false", "false",
            "ProxySSLType", "Proxy SSL Type", "AUTO", "AUTO,ALWAYS,NEVER,TUNNEL", "The SSL type to use when connecting to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "ProxyUser", "Proxy User", "", "", "A user name to be used to authenticate to the ProxyServer proxy.", "false", "Proxy", "string", "true", "false", "false",
            "PseudoColumns", "Pseudo Columns", "", "", "This property indicates whether or not to include pseudo columns as columns to the table.", "false", "", "string", "true", "false", "false",
            "QueryPassthrough", "Query Passthrough", "False", "", "This option passes the query to Hive as-is.", "false", "", "bool", "true", "false", "false",
            "Server", "Server", "", "", "The host name or IP address of the server hosting HiveServer2.", "true", "Authentication", "string", "true", "false", "false",
            "ServerConfigurations", "Server Configurations", "", "", "A name-value list of server configuration variables to override the server defaults.", "false", "", "string", "true", "false", "false",
            "SSLServerCert", "SSL Server Cert", "", "", "The certificate to be accepted from the server when connecting using TLS/SSL.", "false", "", "string", "true", "false", "false",
            "SupportEnhancedSQL", "Support Enhanced SQL", "true", "", "This property enhances SQL functionality beyond what can be supported through the API directly, by enabling in-memory client-side processing.", "false", "", "bool", "true", "false", "false",
            "Tables", "Tables", "", "", "This property restricts the tables reported to a subset of the available tables. For example, Tables=TableA,TableB,TableC.", "false", "Schema", "string", "true", "false", "false",
            "Timeout", "Timeout", "60", "", "The value in seconds until the timeout error is thrown, canceling the operation.", "false", "", "string", "true", "false", "false",
            "TransportMode", "Transport Mode", "BINARY", "BINARY,HTTP", "The transport mode to use to communicate with the Hive server. Accepted entries are BINARY and HTTP.", "true", "Authentication", "string", "true", "false", "false",
            "User", "User", "", "", "The username used to authenticate with Hive.", "false", "Authentication", "string", "true", "false", "false",
            "UseShowDatabasesQuery", "Use Show Databases Query", "False", "", "This option specifies whether the schemas will be retrieved using a SHOW DATABASES query or the GetSchemas Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseShowTablesQuery", "Use Show Tables Query", "False", "", "This option specifies whether the tables will be retrieved using a SHOW TABLES query or the GetTables Thrift API.", "false", "", "bool", "true", "false", "false",
            "UseSSL", "Use SSL", "False", "", "Specifies whether to use SSL Encryption when connecting to Hive.", "false", "", "bool", "true", "false", "false",
            "UseZookeeperDiscovery", "Use Zookeeper Discovery", "False", "", "Specifies whether to use ZooKeeper Service Discovery.", "false", "", "bool", "true", "false", "false",
            "Views", "Views", "", "", "Restricts the views reported to a subset of the available tables. For example, Views=ViewA,ViewB,ViewC.", "false", "Schema", "string", "true", "false", "false",
            "ZookeeperNamespace", "Zookeeper Namespace", "", "", "The namespace configured on ZooKeeper for the Hive Server 2 znodes.", "false", "", "string", "true", "false", "false",
            "AutoCache", "Auto Cache", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "CacheConnection", "Cache Connection", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheLocation", "Cache Location", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheMetadata", "Cache Metadata", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "CacheProvider", "Cache Provider", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheTolerance", "Cache Tolerance", "600", "", "", "false", "Caching", "string", "false", "false", "false",
            "Logfile", "Logfile", "", "", "", "false", "Logging", "string", "false", "false", "false",
            "MaxLogFileSize", "Max Log File Size", "100MB", "", "", "false", "Logging", "string", "false", "false", "false",
            "Offline", "Offline", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "PoolIdleTimeout", "Pool Idle Timeout", "", "", "", "false", "", "string", "false", "false", "false",
            "PoolMaxSize", "Pool Max Size", "100", "", "", "false", "", "string", "false", "false", "false",
            "PoolMinSize", "Pool Min Size", "1", "", "", "false", "", "string", "false", "false", "false",
            "PoolWaitTime", "Pool Wait Time", "", "", "", "false", "", "string", "false", "false", "false",
            "Readonly", "Readonly", "false", "", "", "false", "", "bool", "false", "false", "false",
            "RTK", "RTK", "", "", "", "false", "", "string", "false", "false", "false",
            "Verbosity", "Verbosity", "1", "", "", "false", "Logging", "string", "false", "false", "false",
            "AllowReadOnlyColumnsInUpdate", "Allow Read Only Columns In Update", "false", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanAsBit", "Boolean As Bit", "True", "", "", "false", "", "bool", "false", "false", "false",
            "BooleanColumnSize", "Boolean Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "CacheCommandTimeout", "Cache Command Timeout", "300", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheOptions", "Cache Options", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheSchema", "Cache Schema", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusConnection", "Cache Status Connection", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheStatusProvider", "Cache Status Provider", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CacheTransactionSize", "Cache Transaction Size", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "CallbackURL", "Callback URL", "", "", "", "false", "OAuth", "string", "false", "false", "false",
            "Charset", "Charset", "", "", "", "false", "", "string", "false", "false", "false",
            "CheckPromptMode", "Check Prompt Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "Class", "Class", "", "", "", "false", "", "string", "false", "false", "false",
            "ClientCulture", "Client Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "ConnectTimeout", "Connect Timeout", "", "", "", "false", "", "string", "false", "false", "false",
            "ContentBidiFormatStr", "Content Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "ConvertDatetimeToGMT", "Convert Datetime To GMT", "", "", "", "false", "", "bool", "false", "false", "false",
            "Culture", "Culture", "", "", "", "false", "", "string", "false", "false", "false",
            "DateStringFormat", "Date String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DateTimeStringFormat", "Date Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultColumnSize", "Default Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalPrecision", "Default Decimal Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultDecimalScale", "Default Decimal Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DefaultTimestampScale", "Default Timestamp Scale", "", "", "", "false", "", "string", "false", "false", "false",
            "DisableTelemetry", "Disable Telemetry", "", "", "", "false", "", "string", "false", "false", "false",
            "Driver", "Driver", "", "", "", "false", "", "string", "false", "false", "false",
            "EmptyDateValue", "Empty Date Value", "", "", "", "false", "", "string", "false", "false", "false",
            "EnableLooseCriteriaEvaluation", "Enable Loose Criteria Evaluation", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnableMultipeSyncs", "Enable Multipe Syncs", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EnablePowerBICriteriaModifier", "Enable Power BI Criteria Modifier", "false", "", "", "false", "", "bool", "false", "false", "false",
            "EncAlgo", "Enc Algo", "", "", "", "false", "", "string", "false", "false", "false",
            "EncIV", "Enc IV", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKey", "Enc Key", "", "", "", "false", "", "string", "false", "false", "false",
            "EncKeyLen", "Enc Key Len", "", "", "", "false", "", "string", "false", "false", "false",
            "ExcludeEmbeddedSchemas", "Exclude Embedded Schemas", "False", "", "", "false", "", "string", "false", "false", "false",
            "ExecuteStoredProcForSchema", "Execute Stored Proc For Schema", "True", "", "", "false", "", "string", "false", "false", "false",
            "HideConnectionStringInLog", "Hide Connection String In Log", "false", "", "", "false", "", "bool", "false", "false", "false",
            "IgnoreTypeErrors", "Ignore Type Errors", "", "", "", "false", "", "string", "false", "false", "false",
            "IgnoreTypes", "Ignore Types", "", "", "", "false", "", "string", "false", "false", "false",
            "IncludeSynonyms", "Include Synonyms", "", "", "", "false", "", "string", "false", "false", "false",
            "Jar", "Jar", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcDriverClassName", "Jdbc Driver Class Name", "", "", "", "false", "", "string", "false", "false", "false",
            "JdbcURL", "Jdbc URL", "", "", "", "false", "", "string", "false", "false", "false",
            "LogPrefix", "Log Prefix", "", "", "", "false", "Logging", "string", "false", "false", "false",
            "MaxKeyColumnSize", "Max Key Column Size", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxPrecision", "Max Precision", "", "", "", "false", "", "string", "false", "false", "false",
            "MaxThreads", "Max Threads", "5", "", "", "false", "", "string", "false", "false", "false",
            "MetadataBidiFormatStr", "Metadata Bidi Format Str", "", "", "", "false", "", "string", "false", "false", "false",
            "MinimumDateTime", "Minimum Date Time", "", "", "", "false", "", "bool", "false", "false", "false",
            "OAuthTokenLeaseTime", "OAuth Token Lease Time", "0", "", "", "false", "", "int", "false", "false", "false",
            "OdaDriverClass", "Oda Driver Class", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaJndiName", "Oda Jndi Name", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPassword", "Oda Password", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaPropertyConfigId", "Oda Property Config Id", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaURL", "Oda URL", "", "", "", "false", "", "string", "false", "false", "false",
            "OdaUser", "Oda User", "", "", "", "false", "", "string", "false", "false", "false",
            "OEMKey", "OEM Key", "", "", "", "false", "", "string", "false", "false", "false",
            "PreferredDateFormats", "Preferred Date Formats", "", "", "", "false", "", "string", "false", "false", "false",
            "PreloadDataLocation", "Preload Data Location", "", "", "", "false", "", "string", "false", "false", "false",
            "Prompt", "Prompt", "", "", "", "false", "", "string", "false", "false", "false",
            "QueryCache", "Query Cache", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "RemarksReporting", "Remarks Reporting", "", "", "", "false", "", "string", "false", "false", "false",
            "ReplaceInvalidDatesWithNull", "Replace Invalid Dates With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplaceInvalidTypesWithNull", "Replace Invalid Types With Null", "false", "", "", "false", "", "bool", "false", "false", "false",
            "ReplicateIgnoreDeletedErrors", "Replicate Ignore Deleted Errors", "false", "", "", "false", "Caching", "bool", "false", "false", "false",
            "ReplicateInterval", "Replicate Interval", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReplicateStartDate", "Replicate Start Date", "", "", "", "false", "Caching", "string", "false", "false", "false",
            "ReturnCatalog", "Return Catalog", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnSchema", "Return Schema", "", "", "", "false", "", "bool", "false", "false", "false",
            "ReturnViewsAsTables", "Return Views As Tables", "", "", "", "false", "", "string", "false", "false", "false",
            "SchemaCacheDuration", "Schema Cache Duration", "3600", "", "", "false", "", "string", "false", "false", "false",
            "SelectMethod", "Select Method", "", "", "", "false", "", "string", "false", "false", "false",
            "SetBigStringTryClob", "Set Big String Try Clob", "", "", "", "false", "", "bool", "false", "false", "false",
            "SSLCert", "SSL Cert", "", "", "", "false", "", "string", "false", "false", "false",
            "SupportAccessLinkedMode", "Support Access Linked Mode", "True", "", "", "false", "", "bool", "false", "false", "false",
            "ThrowsKeyNotFound", "Throws Key Not Found", "", "", "", "false", "", "bool", "false", "false", "false",
            "TimeStringFormat", "Time String Format", "", "", "", "false", "", "string", "false", "false", "false",
            "TransactionAsBatch", "Transaction As Batch", "false", "", "", "false", "", "bool", "false", "false", "false",
            "URL", "URL", "", "", "", "false", "", "string", "false", "false", "false",
            "UseCacheInAccessLinkedMode", "Use Cache In Access Linked Mode", "", "", "", "false", "", "string", "false", "false", "false",
            "Username", "Username", "1", "", "", "false", "", "string", "false", "false", "false",
            "ValidateStoredProcedureParameters", "Validate Stored Procedure Parameters", "False", "", "", "false", "", "string", "false", "false", "false"
         };
         // Stores the arguments before the lookup. Nothing here validates includeHidden or the key
         // beyond the match below.
         providerName = provider;
         // Starting one row before index 0 means a getter called before the first successful
         // MoveNext reads a negative index. For example, GetDisplayName would read index -10 and
         // throw IndexOutOfRangeException.
         position = -11;
         this.includeHidden = includeHidden;
         // The null check comes first because lower-casing a null provider would throw. With null,
         // table keeps its null initializer and the instance enumerates nothing.
         if (provider != null)
         {
            // Lower-cased so the match ignores letter case: "ADO", "Ado" and "ado" all reach the
            // same table. Only case is normalized, so a key with surrounding spaces or another
            // spelling matches nothing and leaves table null.
            string key = this.providerName.ToLower();
            // Parallel to the tables array below: the key at index n selects the table at index n.
            // The two arrays must keep the same length and order, or a key will pick the wrong
            // table.
            string[] providers = new string[4] { "ado", "cloudhub", "apiserver", "datasync" };
            // Holds references to the instance tables, not copies. Whichever one is chosen is the
            // same array exposed through the matching internal field.
            string[][] tables = new string[4][] { this.DefaultPropertyTable, this.ExtendedPropertyTable, this.LegacyPropertyTable, this.FullPropertyTable };
            // Linear search over the four keys. For "DataSync" the lowered key "datasync" matches
            // at index 3 and selects FullPropertyTable. For "ApiServer" it matches at index 2 and
            // selects LegacyPropertyTable.
            for (int index = 0; index < providers.Length; index++)
            {
               // Uses exact string equality on the lowered key, so prefixes, suffixes and partial
               // keys do not match.
               if (providers[index].Equals(key))
               {
                  // Assigning the readonly field is allowed only because this runs inside the
                  // constructor. After construction the chosen table cannot be swapped.
                  this.table = tables[index];
                  // Stops at the first match. The four keys are distinct, so at most one can match
                  // in any case.
                  break;
               }
            }
         }
      }

      /// <summary>
      /// Offset 1 of the current row, the display name with spaces, such as "Auth Scheme". Like
      /// every getter here, it does no bounds or null check and relies on MoveNext having just
      /// returned true. With position at 11, it reads index 12.
      /// </summary>
      public string GetDisplayName()
      {
         return this.table[this.position + 1];
      }

      /// <summary>
      /// Offset 2, returned as raw text. Numbers such as "10000" or "600" and flags such as "False"
      /// stay strings, and many rows hold an empty string here.
      /// </summary>
      public string GetDefaultValue()
      {
         return this.table[this.position + 2];
      }

      /// <summary>
      /// Offset 3, a comma-separated list of accepted values, for example "BINARY,HTTP" on
      /// TransportMode, or an empty string on rows without one. Splitting the list is left to the
      /// caller.
      /// </summary>
      public string GetValueList()
      {
         return this.table[this.position + 3];
      }

      /// <summary>
      /// Offset 4. In the cloudhub, apiserver and datasync tables, the rows flagged "false" at
      /// offset 8 carry an empty string here. A walk that includes hidden rows therefore gets empty
      /// descriptions for them.
      /// </summary>
      public string GetDescription()
      {
         return this.table[this.position + 4];
      }

      /// <summary>
      /// Offset 5, as "true" or "false" text. In the tables shown, only a few connection rows such
      /// as AuthScheme, Port, Server and TransportMode hold "true" here.
      /// </summary>
      public string GetIsAdvanced()
      {
         return this.table[this.position + 5];
      }

      /// <summary>
      /// Offset 6, a grouping label such as "Authentication", "Caching", "Proxy" or "Logging". Many
      /// rows leave it empty, so callers grouping by it need a bucket for the empty string.
      /// </summary>
      public string GetCategory()
      {
         return this.table[this.position + 6];
      }

      /// <summary>
      /// Offset 7, a type name as text, mostly "string" or "bool", with "int" on
      /// OAuthTokenLeaseTime. The default value at offset 2 is not converted to this type here.
      /// </summary>
      public string GetDataType()
      {
         return this.table[this.position + 7];
      }

      /// <summary>
      /// Offset 8 is the field FindNext tests. When includeHidden is false, this getter returns
      /// "true" for every row the walk reaches.
      /// </summary>
      public string GetIsVisible()
      {
         return this.table[this.position + 8];
      }

      /// <summary>
      /// Offset 9. FindNext does not consult this field, so it plays no part in which rows are
      /// returned, even though includeHidden controls the filter.
      /// </summary>
      public string GetIsHidden()
      {
         return this.table[this.position + 9];
      }

      /// <summary>
      /// Offset 10, the last field of a row; it holds "true" on the Password, ProxyPassword and
      /// FirewallPassword rows. Position plus 10 is the highest index any getter reads, and it
      /// stays inside the table when the table holds whole rows.
      /// </summary>
      public string GetIsSecret()
      {
         return this.table[this.position + 10];
      }

      /// <summary>
      /// Offset 0, the property name. As an explicit interface member it is reachable only through
      /// an IEnumerator reference, not through a variable typed as this class. After MoveNext
      /// returns false it still returns the last row's name, because position is left unchanged.
      /// </summary>
      object IEnumerator.Current
      {
         get
         {
            // Reads the index in position directly. If MoveNext has never returned true, position
            // is -11 and this throws IndexOutOfRangeException.
            return this.table[this.position];
         }
      }

      /// <summary>
      /// Delegates the search to FindNext and commits the result only on success, so a false result
      /// leaves the cursor where it was. Calls after the end keep returning false, because each
      /// search restarts from the same position and reaches the same end.
      /// </summary>
      public bool MoveNext()
      {
         if (this.FindNext())
         {
            // Example: from position 11 with includeHidden true, FindNext sets nextPosition to 22,
            // and the getters then read indexes 23 to 32.
            this.position = this.nextPosition;
            // A true result means Current and every getter now address a complete row inside the
            // table.
            return true;
         }
         else
         {
            // No further row qualifies. Position and the earlier nextPosition are both left as
            // they were.
            return false;
         }
      }

      /// <summary>
      /// Returns the cursor to its start value, so the next MoveNext begins again at index 0. The
      /// chosen table and the includeHidden filter stay as the constructor set them. nextPosition
      /// needs no reset because FindNext rewrites it before MoveNext ever copies it.
      /// </summary>
      public void Reset()
      {
         position = -11;
      }

      /// <summary>
      /// Scans forward one row at a time from the row after position, without moving position
      /// itself, and records the first acceptable row start in nextPosition. Cost grows with the
      /// rows skipped. Each filtered call made after the leading "true" block walks the whole
      /// trailing block before returning false.
      /// </summary>
      private bool FindNext()
      {
         // A null table, from a null or unknown provider, yields no rows here rather than
         // throwing.
         if (this.table != null)
         {
            // i is the distance from the current row, stepped by the row width. The bound checks
            // only the candidate row's first index, so the later +8 read depends on the table
            // holding whole rows. Example: from -11 in a table of 22 strings, i=11 gives 0, i=22
            // gives 11, and i=33 gives 22, which ends the loop.
            for (int i = 11; this.position + i < this.table.Length; i += 11)
            {
               // With includeHidden set, the first candidate row is accepted at once, so the loop
               // never gets past its first iteration.
               if (this.includeHidden)
               {
                  // The result goes to nextPosition, not position, so MoveNext alone decides
                  // whether to commit it.
                  this.nextPosition = this.position + i;
                  return true;
               }
               // The literal is the receiver, so the test is case-sensitive and a null entry would
               // compare unequal instead of throwing. Example: in the cloudhub table, the row
               // after ZookeeperNamespace is AutoCache with "false" here, so the loop steps on to
               // the next row.
               if ("true".Equals(this.table[this.position + i + 8]))
               {
                  // Stores the absolute index, computed as position plus the distance i. The
                  // search stops at the first flagged row instead of scanning on to the end.
                  this.nextPosition = this.position + i;
                  return true;
               }
            }
         }
         // Reached when the table is null, when position is already on the last row, or when every
         // remaining row failed the flag test. No field changes on this path.
         return false;
      }
   }
}
