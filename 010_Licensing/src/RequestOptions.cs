/*
 * Holds per-request HTTP client settings as private fields with starting values. Collections begin
 * empty rather than null, while bodySink and comparisonOptions begin null. Text fields default to
 * null except charset "utf-8", content type "application/x-www-form-urlencoded", tlsMode "auto"
 * and persistentCookies. persistentCookies holds the string "false", not a bool.
 */
using System.Collections.Generic;

namespace Licensing
{
	internal class RequestOptions
	{
		private IList<string> headerList = new ColumnList<string>();

		private ColumnList<string> cookieList = new ColumnList<string>();

		private ByteSink bodySink = null;

		private OrderedMap headers = new OrderedMap();

		private RenameMap<string, string> parameters = new RenameMap<string, string>();

		private string method = null;

		private string user = null;

		private string password = null;

		private string charset = "utf-8";

		private string accept = null;

		private string userAgent = null;

		private string referer = null;

		private string contentType = "application/x-www-form-urlencoded";

		private string proxyServer = null;

		private string proxyUser = null;

		private string proxyPassword = null;

		private string proxyAuthScheme = null;

		private string authScheme = null;

		private string domain = null;

		private string authToken = null;

		private string sslCert = null;

		private string sslCertStore = null;

		private string sslCertPassword = null;

		private string sslCertSubject = null;

		private string sslServerCert = null;

		private string firewallServer = null;

		private string firewallUser = null;

		private string firewallPassword = null;

		private string firewallType = null;

		protected internal string BaseUrl = null;

		private string otherOptions = null;

		private string logFile = null;

		/// <summary>
		/// Redirects, keep-alive and certificate validation start on, while compression, proxy use,
		/// chunking and test mode start off.
		/// </summary>
		private bool followRedirects = true;

		private bool keepAlive = true;

		private int timeout = 60;

		/// <summary>
		/// 102400 is 100 × 1024 and 262144 is 256 × 1024.
		/// </summary>
		private int bufferSize = 102400;

		private int maxBufferSize = 262144;

		private bool compress = false;

		private bool useProxy = false;

		private bool useChunked = false;

		private string verbosity = null;

		/// <summary>
		/// Both ports start at -1, outside the TCP range of 0 to 65535.
		/// </summary>
		private int proxyPort = -1;

		private string transferLog = null;

		private bool testMode = false;

		private ComparisonOptions comparisonOptions = null;

		private string testFile = null;

		private ItemList2<string> requestLines = new ItemList2<string>();

		private ItemList2<string> responseLines = new ItemList2<string>();

		private ItemList2<ExecutionError> errors = new ItemList2<ExecutionError>();

		/// <summary>
		/// ignoredHeaders and acceptedCodes start as zero-length arrays, not null.
		/// </summary>
		private string[] ignoredHeaders = new string[0];

		private bool validateCertificate = true;

		private int[] acceptedCodes = new int[0];

		private string cookieFile = null;

		private string persistentCookies = "false";

		private int firewallPort = -1;

		private string kerberosSpn = null;

		private string kerberosKeytab = null;

		private string kerberosRealm = null;

		private string kerberosKdc = null;

		private string tlsMode = "auto";

		private string clientId = null;

		private string clientSecret = null;

		private int retryCount = 0;

		private string tokenUrl = null;

		private string scope = null;

		private string state = null;
	}
}
