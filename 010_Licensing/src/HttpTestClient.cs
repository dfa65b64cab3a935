using System;
using System.Collections.Generic;
using System.Threading;

namespace Licensing{

        /// <summary>
        /// Request and response state lives in instance fields, while connectionPool, nextDataLine
        /// and lastTestFile are static. Two pooled instances can hold the same NativeConnection,
        /// and SendRequest locks that connection object so their request building and sending do
        /// not interleave.
        /// </summary>
        internal class HttpTestClient {

            ///<summary>
            ///Creates a new Http instance.
            ///</summary>
            public HttpTestClient() : this(null) {
            }

            ///<summary>
            ///Creates a new Http instance.
            ///</summary>
            public HttpTestClient(IPropertyBag config) : this(config, GetConnectionId(config))  {
            }

            /// <summary>
            /// Reads the iterator key from "iterator@key" only when a config exists, so the
            /// parameterless constructor reaches the main constructor with a null name and a null
            /// iterator key.
            /// </summary>
            public HttpTestClient(IPropertyBag config, string name) : this(config, name, (config != null) ? config.OH("iterator@key") : null) {
            }

            ///<summary>
            ///Creates a new Http instance.
            ///</summary>
            ///
            ///<param name="name">The name of the connection.</param>
            ///
            ///<param name="iteratorKey">The key of the current iterator.</param>
            public HttpTestClient(IPropertyBag config, string name, string iteratorKey)  {
                // A null name is replaced by GetConnectionId, which repeats the lookup the
                // two-argument constructor already made; the outcome is the same either way.
                if (name == null) {
                    name = GetConnectionId(config);
                }

                // The forwarder is created before any connection because every branch below hands
                // it to a NativeConnection, either through the constructor or through F on a
                // reused pooled connection.
                eventForwarder = new ConnectionEventForwarder(this);
                string key = null;
                // The key templates "{0}:{1}" and "{0}:" line up with the name + ":" prefix that
                // CloseConnectionsFor matches and the name + ":" + url keys that
                // CloseConnectionsForUrls looks up, so those statics can find what is stored here.
                // If qV(name) holds, key stays null and the instance takes the unpooled branch.
                if(!ExpressionUtil.qV(name)) {
                    if(iteratorKey != null) {
                        key = ExpressionUtil.hY("{0}:{1}", new string[] { name, iteratorKey });
                    }else {
                        key = ExpressionUtil.hY("{0}:", new string[] { name });
                    }
                }

                // Unpooled path: the instance owns a private connection, runs the full Configure,
                // and keeps properties null, so ReconnectIfUrlChanged never acts for it and Reset
                // disposes the connection.
                if(ExpressionUtil.qV(key)) {
                    usesPool = false;
                    poolKey = null;
                    connection = new NativeConnection(eventForwarder);
                    if(config != null) {
                        Configure(config);
                    }
                    properties = null;
                }else {
                    // Monitor.Enter with a lockTaken flag, paired with the conditional Exit in
                    // finally, releases the pool lock exactly when it was acquired. It locks the
                    // same object as the lock statements in the static close methods, so lookups,
                    // inserts and removals on connectionPool are serialized against each other.
                    usesPool = true;
                    poolKey = key;
                    bool lockTaken = false;
                    try {
                        System.Threading.Monitor.Enter(connectionPool, ref lockTaken);
                        // When an entry exists, c() on its connection decides between reuse and a
                        // private connection. In the rejected case the instance behaves exactly
                        // like the unpooled branch: fresh connection, full Configure, properties
                        // null, and usesPool false so Reset later disposes it.
                        if (connectionPool.ContainsKey(key)) {
                            cacheEntry = connectionPool.h(key);
                            if (!cacheEntry.Connection.c()) {
                                usesPool = false;
                                cacheEntry = null;
                                poolKey = null;
                                connection = new NativeConnection(eventForwarder);
                                if (config != null) {
                                    Configure(config);
                                }
                                properties = null;
                            }else {
                                // Reuse path. Touch restarts the entry's idle clock that IsExpired
                                // measures against twenty minutes. F passes this instance's
                                // forwarder to the shared connection. Only Reconfigure runs, so
                                // defaults, authentication, cookies, timeout, proxy, firewall and
                                // internal settings stay as the first configuring instance left
                                // them.
                                cacheEntry.Touch();
                                connection = cacheEntry.Connection;
                                connection.F(eventForwarder);
                                if (config != null) {
                                    Reconfigure(config);
                                }

                                // IsConnected returns usesPool, which is still true on this
                                // branch, so properties is set whenever a pooled connection is
                                // reused. It is the only place properties becomes non-null, and
                                // that is what later lets ReconnectIfUrlChanged replay Configure
                                // when the target host changes.
                                if (IsConnected()) {
                                    properties = config;
                                }
                            }
                        }else {
                            // New pooled entry: KeepAlive is enabled before Configure, and the
                            // entry is added to the pool only after Configure returns. A Configure
                            // failure, such as ApplyUrl rejecting a non-HTTP url, therefore leaves
                            // no half-configured connection in the pool.
                            connection = new NativeConnection(eventForwarder);
                            connection.TO("KeepAlive=True");
                            cacheEntry = new CacheEntry(connection);
                            if (config != null) {
                                Configure(config);
                            }
                            connectionPool.X(key, cacheEntry);
                            properties = null;
                        }
                    } finally {
                        if (lockTaken) System.Threading.Monitor.Exit(connectionPool);
                    }
                }
            }

          ///<summary>
          ///Sends the data to the server via a POST request and returns the response as a string.
          ///</summary>
          public string PostAndGetText()  {
                // In test-file mode SendRequest fills responseBytes and responseText from the
                // file, so GetResponseText returns the scripted response without any network call.
                SendRequest("post");
            string text = this.GetResponseText();
                return text;
          }

          ///<summary>
          ///Clears any stored response information.
          ///</summary>
          public void Reset() {
                // Both cached response forms are dropped. An unpooled instance disposes its
                // connection here and keeps connection null afterwards, so the null check below
                // skips the detach. A pooled instance keeps its shared connection and passes null
                // to F and "ResetTransferredData" to TO.
                responseText = null;
                responseBytes = null;
                if (!IsConnected()) {
                    ClearPooledState();
                    DisposeConnection();
                }
                listener = null;

                if (connection != null) {
                    connection.F(null);
                    connection.TO("ResetTransferredData");
                }
            }

        /// <summary>
        /// Dispose is followed by nulling the field so the null check in Reset does not touch the
        /// disposed connection again.
        /// </summary>
        private void DisposeConnection() {
            this.connection.Dispose();
            this.connection = null;
        }

          ///<summary>
          ///Returns the response body as a string.
          ///</summary>
          public string GetResponseText() {
                // The text is produced lazily, once, from responseBytes with hE. The charset comes
                // first from the Content-Type header through GetCharsetFromContentType. If qV
                // holds for that name, or hE throws with it, the charset field is used instead;
                // that field defaults to "utf-8" and can be overridden by the "charset" setting.
                if (responseText == null && responseBytes != null) {
                    string responseCharset = GetCharsetFromContentType(GetContentType());
                    if (!(ExpressionUtil.qV(responseCharset))) {
                        try {
                    		responseText = ExpressionUtil.hE(responseBytes, responseCharset);
                        } catch (System.Exception) {
                    	    responseText = ExpressionUtil.hE(responseBytes, charset);
                        }
                    } else {
                    	responseText = ExpressionUtil.hE(responseBytes, charset);
                    }
                }
                // The decoded text stays cached until Reset or the next SendRequest sets
                // responseText to null; in test mode ValidateAgainstTestFile assigns it directly.
                string text = responseText;
                return text;
          }

          ///<summary>
          ///Returns the response body as a byte array.
          ///</summary>
          public byte[] GetResponseBytes() {
                // Returns the array held in the field, not a copy, so a caller that changes it
                // changes what GetResponseText decodes later.
                byte[] bytes = responseBytes;
                return bytes;
          }

          ///<summary>
          ///Returns the content type of the HTTP response.
          ///</summary>
          public string GetContentType() {
                // ParseResponseHeaders keys entries by lowercased header name, which is why the
                // lookup uses "content-type". A value that is not a string yields null, and
                // GetCharsetFromContentType then returns the empty string.
                ParseResponseHeaders();
            	object value = responseHeaders.q("content-type");
                string type;
                if (value is string) {
                	type = (string) value;
                } else {
                	type = null;
                }
                return type;
            }

          ///<summary>
          ///Returns the HTTP response code of the last request.
          ///</summary>
          public int GetStatusCode() {
                // statusCode starts at 0 and is set by the forwarder's status callbacks, or from a
                // StatusCode token in test mode; HandleError substitutes "500" for any value that
                // is not positive.
                int code = statusCode;
                return code;
          }

          /// <summary>
          /// Reports whether o() on the connection equals 1; OnReconnect uses it to decide whether
          /// to accept and clear the collected response headers and cookies.
          /// </summary>
          public bool IsOpen() {
                bool open = connection.o() == 1;
                return open;
          }

          ///<summary>
          ///Sets the url of the request.
          ///</summary>
          public void SetUrl(string value) {
                this.url = value;
          }

          ///<summary>
          ///Sets the request body as bytes.
          ///</summary>
          public void SetPostBytes(byte[] value) {
            	// postBytes takes precedence over postData: SendRequest builds the body from
            	// postData only when postBytes is null, and the multipart and upload modes discard
            	// both.
            	postBytes = value;
          }

          ///<summary>
          ///Sets a value indicating whether the connection is kept alive.
          ///</summary>
          public void SetKeepAlive(bool value) {
          	// Unlike the other setters, which only store a field, this one acts on the connection
          	// immediately, so on a pooled connection it also affects other instances sharing it.
          	if (value) {
                  connection.TO("KeepAlive=true");
                } else {
                  connection.TO("KeepAlive=false");
                }
          }

          ///<summary>
          ///Sets the content that is anticipated for the response.
          ///</summary>
          public void SetAcceptType(string value) {
          	// Applied in SendRequest only when qV is false for it, and also used by
          	// ValidateAgainstTestFile as the Accept value expected in a test file's
          	// RequestHeaders.
          	acceptType = value;
          }

          ///<summary>
          ///Sets the content type of the data submitted.
          ///</summary>
          public void SetContentTypeValue(string value) {
          	// Passed to n before the body is built. It decides whether the urlencoded default is
          	// applied in the plain POST branch, and it is the Content-Type compared in test mode.
          	this.contentType = value;
          }

          ///<summary>
          ///Returns true when this instance uses a pooled connection.
          ///</summary>
          public bool IsConnected() {
                // Returns usesPool. It is true only for instances that joined the pool, and it is
                // cleared by ClearPooledState or by rejecting a cached connection at construction;
                // Reset and the forwarder's OnError branch on it.
                bool pooled = usesPool;
                return pooled;
          }

        ///<summary>
        ///Parses and returns the charset in the content type string provided.
        ///</summary>
        public static string GetCharsetFromContentType(string contentTypeValue) {
        // The input is cut at ";" and each trimmed piece is checked case-insensitively for a
        // "charset" prefix. The first such piece that r splits on "=" into exactly two parts
        // supplies the trimmed second part, and the loop stops there. Null, empty or charset-free
        // input yields the empty string, never null.
        string result = "";
        if(contentTypeValue != null && contentTypeValue != "") {
            string[] parts = StringUtil2.r(contentTypeValue, ";");
            for(int i = 0; i < parts.Length; i++) {
                string part = parts[i].Trim();
                if(part.ToLower().StartsWith("charset")) {
                    string[] pair = StringUtil2.r(part, "=");
                    if(pair.Length == 2) {
                        result = pair[1].Trim();
                        break;
                    }
                }
            }
        }

        string charsetName = (result);
        return charsetName;
    }

        ///<summary>
        ///Closes all pooled connections of the specified name, as well as any expired ones.
        ///</summary>
        ///
        ///<param name="name">The name the connections are pooled under.</param>
          public static void CloseConnectionsFor(string name) {
    	// Keys are gathered under the pool lock, and the connections are closed after it is
    	// released. CloseConnection takes the lock only around removal, so disposal does not hold
    	// up constructors waiting on the pool.
    	ItemList2<string> keys = new ItemList2<string>();
    	lock (connectionPool) {
        	PIN poolKeys = connectionPool.T();
            // The prefix includes the colon, so the name "crm" matches "crm:" and "crm:7" but not
            // "crm2:7". Any entry that IsExpired reports as idle for more than twenty minutes is
            // closed too, whatever its name.
            string prefix = name + ":";
            while (poolKeys.cm()) {
            	string key = (string) poolKeys.OZ();
                CacheEntry entry = connectionPool.h(key);
            	if (key.StartsWith(prefix) || entry.IsExpired()) {
            		keys.Add(key);
            	}
            }
    	}
        // The loop runs over a snapshot of keys, so the removals CloseConnection makes do not
        // disturb the enumeration of the pool.
        for(var n = 0; n < keys.V(); n++) {
    		CloseConnection((string) keys[n]);
    	}
    }

        /// <summary>
        /// Builds exact keys as name + ":" + each entry of keys and closes only those present in
        /// the pool at lookup time; unlike CloseConnectionsFor, expired entries under other names
        /// are left alone.
        /// </summary>
        public static void CloseConnectionsForUrls(string name, System.Collections.Generic.IList<string> keys) {
            ItemList2<string> found = new ItemList2<string>();
            lock (connectionPool) {
                for (var n = 0; n < keys.Count; n++) {
                    string key = name + ":" + keys[n];
                    if (connectionPool.ContainsKey(key)) {
                        found.Add(key);
                    }
                }
            }
            for (var n = 0; n < found.V(); n++) {
                CloseConnection((string) found[n]);
            }
        }

        ///<summary>
        ///Resets the static counter being used for reading through the HTTP Test file.
        ///</summary>
          public static void ResetNextDataLine() {

        // nextDataLine is static, so resetting it affects every instance. The next validation then
        // starts again from the first entry of whichever test file is used.
        nextDataLine = 0;

    }

            /// <summary>
            /// The connectionid setting is returned only when the qn check on config passes with a
            /// default of false; otherwise the result is null, and the constructors then derive the
            /// pool key from that null name.
            /// </summary>
            protected internal static string GetConnectionId(IPropertyBag config) {
                string id = null;
                if(config != null && ExpressionUtil.qn(config.OH(""), false)) {
                    id = config.OH("connectionid");
                }

                string result = id;
                return result;
            }

            private void ApplyUrl(IPropertyBag config) {
                url = config.OH("url");
                if(url != null && !(url.ToLower().StartsWith("http://") || url.ToLower().StartsWith("https://"))) {
                    throw ExceptionFactory.q("HttpException", "The url must begin with http:// or https://", new object[0]);
                }
            }

            /// <summary>
            /// All settings are read up front; the scheme only decides which code is passed to j
            /// and whether the KDC is passed on.
            /// </summary>
            private void ApplyAuthentication(IPropertyBag config) {
                string user = config.OH("user");
                string password = config.OH("password");
                string authScheme = config.OH("");
                string kerberosSpn = config.OH("kerberosspn");
                string kerberosRealm = config.OH("kerberosrealm");
                string kerberosKdc = config.OH("kerberoskdc");
                string kerberosToken = config.OH("kerberostoken");
                string kerberosKeytabFile = config.OH("kerberosKeytabFile");
                // Scheme names map to j codes: basic 0, digest 1, none 3, ntlm 4, negotiate 5. An
                // unrecognized name leaves j untouched. The verbose log in SendRequest tests s()
                // against 4 and 5, the same numbers used here for ntlm and negotiate.
                if(!ExpressionUtil.qV(authScheme)) {
                    if(StringUtil2.e(authScheme, "basic")) {
                        this.connection.j(0);
                    }else {
                        if(StringUtil2.e(authScheme, "digest")) {
                            this.connection.j(1);
                        }else {
                            if(StringUtil2.e(authScheme, "none")) {
                                this.connection.j(3);
                            }else {
                                if(StringUtil2.e(authScheme, "ntlm")) {
                                    this.connection.j(4);
                                }else {
                                    if(StringUtil2.e(authScheme, "negotiate")) {
                                        this.connection.j(5);
                                        // The KDC is passed only under the negotiate scheme, and
                                        // without quotes, unlike the SPN, token and keytab values
                                        // below.
                                        if(!ExpressionUtil.qV(kerberosKdc)) {
                                            this.connection.TO("KerberosKDC=" + kerberosKdc);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // SPN, token and keytab values are passed whatever scheme was chosen, each wrapped
                // in double quotes inside the TO string.
                if(!ExpressionUtil.qV(kerberosSpn)) {
                    this.connection.TO("KerberosSPN=\"" + kerberosSpn + "\"");
                }

                if(!ExpressionUtil.qV(kerberosToken)) {
                    this.connection.TO("KerberosToken=\"" + kerberosToken + "\"");
                }

                if(!ExpressionUtil.qV(kerberosKeytabFile)) {
                    this.connection.TO("KerberosKeytabFile=\"" + kerberosKeytabFile + "\"");
                }

                // User and password go to TA and L separately; each is skipped when qV holds for
                // it, so a configured user with no password passes only the user.
                if(!ExpressionUtil.qV(user)) {
                    this.connection.TA(user);
                }

                if(!ExpressionUtil.qV(password)) {
                    this.connection.L(password);
                }
            }

            private void ApplyLogging(IPropertyBag config) {
                // Every logging setting depends on verbosity being present. Without it logFile
                // keeps its previous value (null on a new instance), and SendRequest writes no
                // request or response log at all.
                if(!ExpressionUtil.qV(config.OH("verbosity"))) {
                    logFile = config.OH("logfile");
                    // Verbosity defaults to 1 when unparsable. ToLogLevel maps it onto TO's
                    // LogLevel, for example verbosity 3 becomes "LogLevel=2". Any exception from
                    // that call is swallowed, so an unsupported level does not stop configuration.
                    verbosity = ExpressionUtil.qq(config.OH("verbosity"), 1);
                    hideRequest = ExpressionUtil.qn(config.OH("hiderequestfromlogfile"), false);
                    hideResponse = ExpressionUtil.qn(config.OH("hideresponsefromlogfile"), false);
                    connectionId = config.OH("connectionid");
                    try {
                        this.connection.TO("LogLevel=" + ToLogLevel(verbosity));
                    } catch(System.Exception) {
                    }

                    string sensitiveUrlParams = config.OH("sensitiveurlparams");
                    string authScheme = config.OH("");
                    // The sensitive-parameter list is replaced only when sensitiveurlparams is
                    // set. "Authorization" is added to it only when the scheme matches "basic", so
                    // it is never added without that setting. Redact later passes a copy of this
                    // list to g for URLs, headers and bodies.
                    if(!ExpressionUtil.qV(sensitiveUrlParams)) {
                        sensitiveParams = new ColumnList<string>();
                        sensitiveParams.Y(ExpressionUtil.qW(sensitiveUrlParams, true));
                        if(authScheme != null && StringUtil2.e(authScheme, "basic")) {
                            sensitiveParams.Add("Authorization");
                        }
                    }
                }
            }

            private void ApplyInternalConfig(IPropertyBag config) {
                // Each internalconfig entry is passed verbatim to TO in index order, as many as OG
                // reports, so later entries can override earlier ones and the fixed settings that
                // follow can override both.
                if(config.OG("internalconfig") > 0) {
                    int count = config.OG("internalconfig");
                    for(int i = 0; i < count; i++) {
                        this.connection.TO(config.yZ("internalconfig", i));
                    }
                }

                string recordToFile = config.OH("recordtofile");
                if(!ExpressionUtil.qV(recordToFile)) {
                    this.connection.TO("RecordToFile=\"" + recordToFile + "\"");
                }

                // The two security API switches are exclusive: when UseInternalSecurityAPI is
                // true, UseManagedSecurityAPI is not consulted at all.
                if(ExpressionUtil.qn(config.OH("UseInternalSecurityAPI"), false)) {
                    this.connection.TO("UseInternalSecurityAPI=true");
                }else {
                    if(ExpressionUtil.qn(config.OH("UseManagedSecurityAPI"), false)) {
                        this.connection.TO("UseManagedSecurityAPI=true");
                    }
                }

                // Choosing the platform HTTP client also re-enables KeepAlive after it.
                if(ExpressionUtil.qn(config.OH("UsePlatformHTTP"), false)) {
                    this.connection.TO("UsePlatformHTTPClient=true");
                    this.connection.TO("KeepAlive=True");
                }

                if(!ExpressionUtil.qV(config.OH("SSLEnabledProtocols"))) {
                    this.connection.TO("SSLEnabledProtocols=" + config.OH("SSLEnabledProtocols"));
                }

                if(ExpressionUtil.qn(config.OH("PreAuthenticate"), false)) {
                    this.connection.TO("PreAuthenticate=true");
                }

                if(!ExpressionUtil.qV(config.OH("PostDataAfterNegotiate"))) {
                    // The flag is read with a default of true and concatenated as a C# bool, so TO
                    // receives "PostDataAfterNegotiate=True" or "PostDataAfterNegotiate=False".
                    this.connection.TO("PostDataAfterNegotiate=" + ExpressionUtil.qn(config.OH("PostDataAfterNegotiate"), true));
                }
            }

            private void ApplyErrorHandling(IPropertyBag config) {
                if(config != null) {
                    if(!ExpressionUtil.qV(config.OH("retrystatuscodes"))) {
                        // Each status code is converted with qE and kept in retryStatusCodes,
                        // which HandleError checks only while retryEnabled is true.
                        string[] codes = ExpressionUtil.qW(config.OH("retrystatuscodes"), true);
                        retryStatusCodes = new int[codes.Length];
                        for(int i = 0; i < codes.Length; i++) {
                            retryStatusCodes[i] = ExpressionUtil.qE(codes[i]);
                        }
                    }

                    if(config.OG("errormessagepath") > 0) {
                        errorMessagePaths = new ItemList2<string>();
                        for(int i = 0; i < config.OG("errormessagepath"); i++) {
                            errorMessagePaths.Add(config.yZ("errormessagepath", i));
                        }
                    }

                    if(config.OG("errorcodepath") > 0) {
                        errorCodePaths = new ItemList2<string>();
                        for(int i = 0; i < config.OG("errorcodepath"); i++) {
                            errorCodePaths.Add(config.yZ("errorcodepath", i));
                        }
                    }

                    // Retry rules are built only when errorretrypath and errorretryvalue have the
                    // same non-zero count; with 3 paths and 2 values no rules are created at all.
                    // The match mode defaults to EQUALS and becomes CONTAINS only when qD accepts
                    // the retrymatch value against "CONTAINS".
                    if(config.OG("errorretrypath") > 0 && config.OG("errorretryvalue") > 0 && config.OG("errorretrypath") == config.OG("errorretryvalue")) {
                        string match = "EQUALS";
                        if(!ExpressionUtil.qV(config.OH("retrymatch")) && ExpressionUtil.qD(config.OH("retrymatch"), "CONTAINS")) {
                            match = "CONTAINS";
                        }

                        retryRules = new ItemList2<ExecutionError>();
                        for(int i = 0; i < config.OG("errorretrypath"); i++) {
                            ExecutionError rule = new ExecutionError("");
                            rule.u(config.yZ("errorretrypath", i));
                            rule.M(config.yZ("errorretryvalue", i));
                            // Rule i receives a max-retries value only when at least i + 1
                            // errormaxreqretries entries exist, and the same holds for
                            // errorretrywaittime; -1 is the fallback passed to qq.
                            if(config.OG("errormaxreqretries") > i) {
                                rule.b(ExpressionUtil.qq(config.OH("errormaxreqretries"), -1));
                            }

                            if(config.OG("errorretrywaittime") > i) {
                                rule.X(ExpressionUtil.qq(config.OH("errorretrywaittime"), -1));
                            }

                            rule.h(match);
                            retryRules.Add(rule);
                        }
                    }

                    if(!ExpressionUtil.qV(config.OH("errormessageencoding"))) {
                        errorMessageEncoding = config.OH("errormessageencoding");
                    }
                }
            }

            /// <summary>
            /// Names and values are paired by index. Two names with one value throw a
            /// ConversionException before any header is added; matching counts add every pair to
            /// requestHeaders in order.
            /// </summary>
            private void ApplyHeaders(IPropertyBag config) {
                if(config.OG("header:name") > 0) {
                    int nameCount = config.OG("header:name");
                    int valueCount = config.OG("header:value");
                    if(nameCount != valueCount) {
                        throw new ConversionException("Mismatch between header:name and header:value parameters");
                    }else {
                        for(int i = 0; i < nameCount; i++) {
                            string name = config.yZ("header:name", i);
                            string value = config.yZ("header:value", i);
                            requestHeaders.q(name, value);
                        }
                    }
                }
            }

            private void ApplyProxy(IPropertyBag config) {
                string proxyServer = null;
                // proxyAuto starts as "false", stays "false" when qV holds for the setting, and is
                // otherwise lowercased, so "TRUE" and "True" both enable automatic proxy
                // detection.
                string proxyAuto = "false";
                int proxyPort = -1;
                string proxyUser = null;
                string proxyPassword = null;
                string proxyAuthScheme = null;
                string proxyAuthToken = null;
                string proxySslType = "auto";
                string proxyExceptions = null;
                proxyServer = config.OH("proxy_server");
                proxyAuto = config.OH("proxy_auto");
                if(ExpressionUtil.qV(proxyAuto)) {
                    proxyAuto = "false";
                }else {
                    proxyAuto = proxyAuto.ToLower();
                }

                // Proxy details are read only when a server is named or auto detection is on. The
                // port falls back to 0, and the SSL type keeps "auto" unless a value is given.
                if(!ExpressionUtil.qV(proxyServer) || proxyAuto.Equals("true")) {
                    proxyPort = ExpressionUtil.qq(config.OH("proxy_port"), 0);
                    proxyUser = config.OH("proxy_user");
                    proxyPassword = config.OH("proxy_password");
                    proxyAuthToken = config.OH("proxy_authtoken");
                    proxyAuthScheme = config.OH("");
                    proxyExceptions = config.OH("proxy_exceptions");
                    string sslType = config.OH("proxy_ssltype");
                    if(sslType != null) {
                        proxySslType = sslType;
                    }
                }

                if(!ExpressionUtil.qV(proxyServer) || proxyAuto.Equals("true")) {
                    this.connection.U(proxyServer, proxyPort);
                    // Proxy scheme codes passed to z: basic 0, digest 1, proprietary 2, none 3,
                    // ntlm 4, negotiate 5. An unknown name leaves z untouched.
                    if(!ExpressionUtil.qV(proxyAuthScheme)) {
                        if(StringUtil2.e(proxyAuthScheme, "basic")) {
                            this.connection.z(0);
                        }else {
                            if(StringUtil2.e(proxyAuthScheme, "digest")) {
                                this.connection.z(1);
                            }else {
                                if(StringUtil2.e(proxyAuthScheme, "proprietary")) {
                                    this.connection.z(2);
                                }else {
                                    if(StringUtil2.e(proxyAuthScheme, "none")) {
                                        this.connection.z(3);
                                    }else {
                                        if(StringUtil2.e(proxyAuthScheme, "ntlm")) {
                                            this.connection.z(4);
                                        }else {
                                            if(StringUtil2.e(proxyAuthScheme, "negotiate")) {
                                                this.connection.z(5);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    if(!ExpressionUtil.qV(proxyUser)) {
                        this.connection.Tj(proxyUser);
                    }

                    if(!ExpressionUtil.qV(proxyPassword)) {
                        this.connection.TH(proxyPassword);
                    }

                    if(!ExpressionUtil.qV(proxyAuthToken)) {
                        this.connection.TO("ProxyAuthorization=" + proxyAuthToken);
                    }

                    // SSL modes passed to Te: auto 0, always 1, never 2, tunnel 3. With the "auto"
                    // default Te always receives 0 unless another value is configured, and an
                    // unknown value skips Te.
                    if(StringUtil2.e(proxySslType, "auto")) {
                        this.connection.Te(0);
                    }else {
                        if(StringUtil2.e(proxySslType, "always")) {
                            this.connection.Te(1);
                        }else {
                            if(StringUtil2.e(proxySslType, "never")) {
                                this.connection.Te(2);
                            }else {
                                if(StringUtil2.e(proxySslType, "tunnel")) {
                                    this.connection.Te(3);
                                }
                            }
                        }
                    }

                    if(!ExpressionUtil.qV(proxyExceptions)) {
                        this.connection.TO("ProxyExceptionsList=" + proxyExceptions);
                    }
                }

                // With auto detection on, proxy read errors are suppressed and TT(true) is called;
                // U above then receives the configured server, or null when only auto detection
                // was requested.
                if(proxyAuto.Equals("true")) {
                    this.connection.TO("RaiseProxyReadErrors=false");
                    this.connection.TT(true);
                }
            }

            private void ApplyFirewall(IPropertyBag config) {
                string firewallServer = config.OH("firewall_server");
                // Nothing happens without a firewall server. The port defaults to 0, the password
                // is passed only together with a user, and t() runs before the server and port are
                // passed.
                if(!ExpressionUtil.qV(firewallServer)) {
                    int firewallPort = ExpressionUtil.qq(config.OH("firewall_port"), 0);
                    string firewallUser = config.OH("firewall_user");
                    string firewallPassword = config.OH("firewall_password");
                    string firewallType = ExpressionUtil.qf(config.OH("firewall_type"), "");
                    this.connection.t();
                    this.connection.S(firewallServer);
                    this.connection.Y(firewallPort);
                    if(!ExpressionUtil.qV(firewallUser)) {
                        this.connection.O(firewallUser);
                        this.connection.abm(firewallPassword);
                    }

                    // Firewall types passed to p: none 0, tunnel 1, socks4 2, socks5 3. The type
                    // defaults through qf to the empty string, which matches none of these, so p
                    // is skipped unless a type is given.
                    if(StringUtil2.e(firewallType, "none")) {
                        this.connection.p(0);
                    }else {
                        if(StringUtil2.e(firewallType, "tunnel")) {
                            this.connection.p(1);
                        }else {
                            if(StringUtil2.e(firewallType, "socks4")) {
                                this.connection.p(2);
                            }else {
                                if(StringUtil2.e(firewallType, "socks5")) {
                                    this.connection.p(3);
                                }
                            }
                        }
                    }
                }
            }

            private void ApplyTestAndSslSettings(IPropertyBag config) {
                // charset is only overridden, never cleared. On reconnect, ReconnectIfUrlChanged
                // additionally restores the value held before Configure ran.
                string configuredCharset = config.OH("charset");
                if(!ExpressionUtil.qV(configuredCharset)) {
                    charset = configuredCharset;
                }

                // Redact copies sensitiveParams on every call, so it is given an empty list here
                // when ApplyLogging did not create one.
                if(sensitiveParams == null) {
                    sensitiveParams = new ColumnList<string>();
                }

                testFile = config.OH("");
                // lastTestFile is static. Switching any instance to a different test file restarts
                // the shared nextDataLine walk, while reusing the same file keeps stepping through
                // its entries across instances.
                if(!ExpressionUtil.qV(testFile)) {
                    if(!testFile.Equals(lastTestFile)) {
                        ResetNextDataLine();
                    }

                    lastTestFile = testFile;
                }

                // The current field value is the default, so on Reconfigure a missing setting
                // keeps what an earlier Configure set.
                testFileIsByteData = ExpressionUtil.qn(config.OH("__httpTestFileIsByteData"), testFileIsByteData);
                generateTestFile = config.OH("");
                generateTestFileParams = config.OH("");
                sslCert = config.OH("sslcert");
                if(!ExpressionUtil.qV(config.OH("localhost"))) {
                    this.connection.x(config.OH("localhost"));
                }

                // A client certificate needs a type that lc accepts; -1 throws before anything
                // reaches abm. A missing password becomes "" and a missing subject becomes "*".
                if(!ExpressionUtil.qV(config.OH("SSLClientCert"))) {
                    int certType = ExpressionUtil.lc(config.OH("SSLClientCertType"));
                    string cert = config.OH("SSLClientCert");
                    string certPassword = ExpressionUtil.qV(config.OH("SSLClientCertPassword")) ? "" : config.OH("SSLClientCertPassword");
                    string certSubject = ExpressionUtil.qV(config.OH("SSLClientCertSubject")) ? "*" : config.OH("SSLClientCertSubject");
                    if(certType == -1) {
                        throw new ConversionException("The SSLClientCertType value '" + config.OH("SSLClientCertType") + "' is invalid.");
                    }

                    this.connection.abm(certType, cert, certPassword, certSubject);
                }
            }

            private void ApplyDefaults(IPropertyBag config) {
                // These defaults run before the settings that override them: Configure later
                // passes the timeout setting to Tn, replacing the 60 given here, and SendRequest
                // passes redirectMode to G whenever it is not -1.
                this.connection.Tp(0L);
                this.connection.TO("SynchronizeEvents=false");
                this.connection.TO("OutBufferSize=0x10100");
                this.connection.TO("InBufferSize=0x10100");
                this.connection.TO("SSLIncludeCertChain=True");
                // With no useragent setting a fixed built-in agent string is used; otherwise the
                // configured text is passed unchanged.
                if(ExpressionUtil.qV(config.OH("useragent"))) {
                    this.connection.TO("UserAgent=EvdeFen Data Provider Engine - www.evdefen.example - Accepts: gzip");
                }else {
                    this.connection.TO("UserAgent=" + config.OH("useragent"));
                }

                this.connection.TO("HTTPVersion=1.1");
                this.connection.H(true);
                this.connection.G(1);
                this.connection.Tn(60);
                this.connection.TO("AllowNTLMFallback=True");
            }

            private void Configure(IPropertyBag config) {
                // Logging runs first so logFile, verbosity and sensitiveParams exist before later
                // steps, and ApplyDefaults runs before everything that may override its connection
                // values.
                ApplyLogging(config);
                ApplyDefaults(config);
                ApplyUrl(config);
                ApplyAuthentication(config);
                // The cookie loop runs up to the larger of the cookiename and cookievalue counts,
                // so 3 names with 2 values still makes 3 calls to X with the indexed entries.
                int cookieCount = config.OG("cookiename");
                cookieCount = (cookieCount < config.OG("cookievalue")) ? config.OG("cookievalue") : cookieCount;
                for(int i = 0; i < cookieCount; i++) {
                    cookies.X(config.yZ("cookiename", i), config.yZ("cookievalue", i));
                }

                ApplyHeaders(config);
                // The timeout setting defaults to 60 through qq and replaces the Tn(60) from
                // ApplyDefaults.
                this.connection.Tn(ExpressionUtil.qq(config.OH("timeout"), 60));
                ApplyProxy(config);
                this.ApplyFirewall(config);
                ApplyInternalConfig(config);
                this.ApplyErrorHandling(config);
                // Test and SSL settings run last; they also guarantee sensitiveParams is non-null
                // before any Redact call.
                ApplyTestAndSslSettings(config);
            }

            /// <summary>
            /// Only the settings that belong to this caller, not to the shared connection, are
            /// reapplied when a pooled connection is reused: logging, url, headers, error handling,
            /// and test and SSL settings.
            /// </summary>
            private void Reconfigure(IPropertyBag config) {
                ApplyLogging(config);
                ApplyUrl(config);
                ApplyHeaders(config);
                this.ApplyErrorHandling(config);
                ApplyTestAndSslSettings(config);
            }

            private void ReconnectIfUrlChanged() {
                // Acts only for a reused pooled connection, since properties is set nowhere else.
                // It is skipped when qV holds for url or e(), or when e() starts with "/".
                if(usesPool && properties != null && !(ExpressionUtil.qV(url) || ExpressionUtil.qV(connection.e()) || connection.e().StartsWith("/"))) {
                    bool sameHost = true;
                    try {
                        // The hosts are compared through qk and qD. If either throws, the full url
                        // strings are compared instead, so any textual difference then counts as a
                        // different host.
                        sameHost = ExpressionUtil.qD(ExpressionUtil.qk(url), ExpressionUtil.qk(connection.e()));
                    } catch(System.Exception) {
                        sameHost = url.Equals(connection.e());
                    }

                    if(!sameHost) {
                        // Configure's ApplyUrl and ApplyTestAndSslSettings reassign url and
                        // charset from the saved properties, so the values in use are saved first.
                        // Without this, a url passed to SetUrl would be lost.
                        string savedUrl = url;
                        string savedCharset = charset;
                        bool savedHideRequest = hideRequest;
                        bool savedHideResponse = hideResponse;
                        // U(false), p(), V() and f() run on the shared connection, and KeepAlive
                        // is enabled before the full Configure replay. Proxy, firewall,
                        // authentication, cookies and timeouts are thus rebuilt against the same
                        // settings for the new host.
                        this.connection.U(false);
                        this.connection.p();
                        this.connection.V();
                        this.connection.f();
                        this.connection.TO("KeepAlive=True");
                        Configure(properties);
                        url = savedUrl;
                        // The saved charset is put back only when qV is false for it, and url and
                        // both hide flags are always restored, so the request that triggered the
                        // reconnect goes out as the caller prepared it.
                        if(!ExpressionUtil.qV(savedCharset)) {
                            charset = savedCharset;
                        }

                        hideRequest = savedHideRequest;
                        hideResponse = savedHideResponse;
                    }
                }
            }

            private void SendRequest(string method) {
                    // With a test file configured no connection is used: ValidateAgainstTestFile
                    // checks the request and fills the response fields from the file instead.
                    if(!ExpressionUtil.qV(testFile)) {
                        ValidateAgainstTestFile(method);
                    }else {
                        // The connection is captured in a local before locking, so the same object
                        // is locked and released even if a reconnect runs inside. Pooled instances
                        // sharing the connection thus send one at a time.
                        NativeConnection current = connection;
                        lock (current) {
                                // Response text, cookies and headers are reset per request. A
                                // fresh responseHeaders map is what lets ParseResponseHeaders,
                                // which runs only on an empty map, parse this response.
                                responseText = null;
                                responseCookies = new OrderedMap();
                                responseHeaders = new OrderedMap();
                                ReconnectIfUrlChanged();
                                // The url is passed to TS first. Everything after reads the
                                // effective address back through e(), including the log entry and
                                // the final send call.
                                connection.TS(url);
                                if(!ExpressionUtil.qV(requestOption1)) {
                                    connection.B(requestOption1);
                                }

                                if(uploadStream != null) {
                                    connection.Tw(uploadStream);
                                }

                                if(redirectMode != -1) {
                                    connection.G(redirectMode);
                                }

                                if(!ExpressionUtil.qV(requestOption2)) {
                                    connection.e(requestOption2);
                                }

                                if(!ExpressionUtil.qV(requestOption3)) {
                                    connection.K(requestOption3);
                                }

                                if(!ExpressionUtil.qV(requestOption4)) {
                                    connection.TU(requestOption4);
                                }

                                if(!ExpressionUtil.qV(acceptType)) {
                                    connection.T(acceptType);
                                }

                                if(!ExpressionUtil.qV(contentType)) {
                                    connection.n(contentType);
                                }

                                // When F() is positive, f() runs once before the names and values
                                // are passed to L one by one.
                                PIN cookieNames = cookies.T();
                                if(cookies.F() > 0) {
                                    connection.f();
                                }

                                while(cookieNames.cm()) {
                                    string cookieName = (string) cookieNames.OZ();
                                    connection.L(cookieName, cookies.h(cookieName));
                                }

                                if(StringUtil2.e(method, "post")) {
                                    string mode = postDataMode;
                                    if(!ExpressionUtil.qV(mode) && StringUtil2.e(mode, "querystring")) {
                                        method = "get";
                                        this.connection.TS(url + "?" + BuildQueryString(formParams));
                                    }
                                }

                                // Each header becomes "Name: value" followed by CRLF; an empty
                                // value is written as two double quotes. The Substring drops the
                                // final CRLF, so headers X-A=1 and X-B empty give "X-A: 1\r\nX-B:
                                // \"\"".
                                if(requestHeaders != null && requestHeaders.M() > 0) {
                                    CharBuffer headerText = new CharBuffer();
                                    PIN headerNames = requestHeaders.o();
                                    while(headerNames.cm()) {
                                        string headerName = (string) headerNames.OZ();
                                        string headerValue = (string) requestHeaders.q(headerName);
                                        headerText.cw(headerName);
                                        headerText.cw(": ");
                                        if(ExpressionUtil.qV(headerValue)) {
                                            headerText.cw("\"\"");
                                        }else {
                                            headerText.cw(headerValue);
                                        }

                                        headerText.cw("\r\n");
                                    }

                                    connection.i(headerText.ToString().Substring(0, headerText.b() - 2));
                                }else {
                                    connection.i("");
                                }

                                // The default body is postBytes, or the bytes hO makes from
                                // postData and charset. Each method branch below may use it,
                                // replace it, or ignore it.
                                byte[] body = postBytes;
                                if(body == null) {
                                    body = ExpressionUtil.hO(postData, charset);
                                }

                                // PATCH and PUT send that body unchanged with the method name
                                // passed to R.
                                if(StringUtil2.e(method, "patch")) {
                                    connection.R("PATCH");
                                    connection.M(body);
                                }else {
                                    if(StringUtil2.e(method, "put")) {
                                        connection.R("PUT");
                                        connection.M(body);
                                    }else {
                                        if(StringUtil2.e(method, "post")) {
                                            string mode = postDataMode;
                                            if(StringUtil2.e(mode, "querystring")) {
                                                connection.TS(url + "?" + BuildQueryString(formParams));
                                                connection.R("GET");
                                            }else {
                                                // The boundary is made once per instance and reused
                                                // by later multipart requests. The body is laid out
                                                // as the "--boundary" bytes, then each form part,
                                                // which BuildMultipartBody closes with the boundary
                                                // again, then two 45 bytes (ASCII "-"). One field
                                                // f=v gives "--B\r\nContent-Disposition: form-data;
                                                // name=\"f\"\r\n\r\nv\r\n--B--".
                                                if(StringUtil2.e(mode, "multipartformdata")) {
                                                    if(ExpressionUtil.qV(boundary)) {
                                                        CreateBoundary();
                                                    }

                                                    connection.R("POST");
                                                    connection.n("multipart/form-data; boundary=\"" + boundary + "\"");
                                                    // In multipart mode the body from postBytes or
                                                    // postData is discarded; only form fields reach the
                                                    // request.
                                                    body = new byte[0];
                                                    int length = boundaryBytes.Length;
                                                    body = Resize(body, length);
                                                    CopyInto(boundaryBytes, body, 0);
                                                    if(formParams != null && formParams.M() > 0) {
                                                        byte[] formBytes = ExpressionUtil.hO(BuildMultipartBody(formParams), charset);
                                                        length = body.Length;
                                                        body = Resize(body, (body.Length + formBytes.Length));
                                                        CopyInto(formBytes, body, length);
                                                    }

                                                    length = body.Length;
                                                    body = Resize(body, length + 2);
                                                    byte[] dashes = new byte[2];
                                                    dashes[0] = 45;
                                                    dashes[1] = 45;
                                                    CopyInto(dashes, body, length);
                                                    connection.M(body);
                                                }else {
                                                    // A plain POST falls back to the query-string form
                                                    // of formParams only when the prepared body is null
                                                    // or empty. The urlencoded content type is passed
                                                    // only when qV holds for I(), so a type from
                                                    // SetContentTypeValue is kept.
                                                    connection.R("POST");
                                                    if(body == null || body.Length == 0) {
                                                        body = ExpressionUtil.hO(BuildQueryString(formParams), charset);
                                                    }

                                                    string currentContentType = connection.I();
                                                    if(ExpressionUtil.qV(currentContentType)) {
                                                        connection.n("application/x-www-form-urlencoded");
                                                    }

                                                    connection.M(body);
                                                }
                                            }
                                        }else {
                                            // A GET passes getOption to w and still hands the
                                            // prepared body to M.
                                            if(StringUtil2.e(method, "get")) {
                                                connection.w(getOption);
                                                connection.R("GET");
                                                connection.M(body);
                                            }else {
                                                if(StringUtil2.e(method, "delete")) {
                                                    connection.R("DELETE");
                                                    connection.M(body);
                                                }else {
                                                    // An upload uses the multipart layout and appends
                                                    // uploadBytes, when non-empty, directly after the
                                                    // last form part and before the closing "--". With
                                                    // no form fields the body is "--B", the upload
                                                    // bytes, then "--".
                                                    if(StringUtil2.e(method, "upload")) {
                                                        if(ExpressionUtil.qV(boundary)) {
                                                            CreateBoundary();
                                                        }

                                                        connection.R("POST");
                                                        connection.n("multipart/form-data; boundary=\"" + boundary + "\"");
                                                        byte[] uploadBody = new byte[0];
                                                        int length = boundaryBytes.Length;
                                                        uploadBody = Resize(uploadBody, length);
                                                        CopyInto(boundaryBytes, uploadBody, 0);
                                                        if(formParams != null && formParams.M() > 0) {
                                                            byte[] formBytes = ExpressionUtil.hO(BuildMultipartBody(formParams), charset);
                                                            length = uploadBody.Length;
                                                            uploadBody = Resize(uploadBody, (uploadBody.Length + formBytes.Length));
                                                            CopyInto(formBytes, uploadBody, length);
                                                        }

                                                        if(uploadBytes != null && uploadBytes.Length > 0) {
                                                            length = uploadBody.Length;
                                                            uploadBody = Resize(uploadBody, (uploadBody.Length + uploadBytes.Length));
                                                            CopyInto(uploadBytes, uploadBody, length);
                                                        }

                                                        length = uploadBody.Length;
                                                        uploadBody = Resize(uploadBody, length + 2);
                                                        byte[] dashes = new byte[2];
                                                        dashes[0] = 45;
                                                        dashes[1] = 45;
                                                        CopyInto(dashes, uploadBody, length);
                                                        connection.M(uploadBody);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                                // requestUrl is read again inside the try, after all url changes,
                                // and passed through RedactSensitive before it reaches the log.
                                bool failed = false;
                                string requestUrl = connection.e();
                                try {
                                    connection.Tp(transferTimeout);
                                    if(!ExpressionUtil.qV(logFile)) {
                                        requestUrl = connection.e();
                                        requestUrl = RedactSensitive(requestUrl);
                                        if(!ExpressionUtil.qV(connectionId)) {
                                            LogWriter.Find(logFile).LogFormatted(2, "[Connection: {0}]\t[Request] {1} {2}", new string[] { connectionId, method.ToUpper(), requestUrl });
                                        }else {
                                            LogWriter.Find(logFile).LogFormatted(2, "[Request] {0} {1}", new string[] { method.ToUpper(), requestUrl });
                                        }
                                    }

                                    // GET goes to TG and HEAD to TR, PUT to TB; every other
                                    // method, including post, patch, delete and upload, goes to TK
                                    // with the same e() address.
                                    if(StringUtil2.e(method, "get")) {
                                        connection.TG(connection.e());
                                    }else {
                                        if(StringUtil2.e(method, "head")) {
                                            connection.TR(connection.e());
                                        }else {
                                            if(StringUtil2.e(method, "put")) {
                                                connection.TB(connection.e());
                                            }else {
                                                connection.TK(connection.e());
                                            }
                                        }
                                    }

                                    // The response bytes are stored and the headers parsed right
                                    // away, so GetContentType and GetResponseText work as soon as
                                    // SendRequest returns.
                                    responseBytes = connection.M();
                                    ParseResponseHeaders();
                                } catch(System.Exception ex) {
                                    string message = ExpressionUtil.ln(ex);
                                    failed = true;
                                    HandleError(message, true, ex);
                                } finally {
                                    // The summary line is written at level 2 on every request,
                                    // failed or not, with K() and the BytesTransferred value; the
                                    // detailed dump below needs verbosity 3 or more.
                                    if(!ExpressionUtil.qV(logFile)) {
                                        if(!ExpressionUtil.qV(connectionId)) {
                                            LogWriter.Find(logFile).LogFormatted(2, "[Connection: {0}]\t[Response] {1}, {2} Bytes Transferred", new string[] { connectionId, connection.K(), connection.TO("BytesTransferred") });
                                        }else {
                                            LogWriter.Find(logFile).LogFormatted(2, "[Response] {0}, {1} Bytes Transferred", new string[] { connection.K(), connection.TO("BytesTransferred") });
                                        }

                                        if(verbosity >= 3) {
                                            CharBuffer log = new CharBuffer();
                                            if(!ExpressionUtil.qV(connectionId)) {
                                                log.cw("[Connection: ").cw(connectionId).cw("]\t");
                                            }

                                            log.cw("[Request]\r\n[HTTP Headers]\r\n");
                                            log.cw("HTTP Auth Scheme: ").cw(connection.s());
                                            log.cw("\r\nUser: ").cw(connection.j());
                                            // The password passes through z with "." and "*"
                                            // before logging. The NTLM notes appear only for s()
                                            // code 4 with neither user nor password set, and the
                                            // extra 401 note only when statusCode is 401.
                                            log.cw("\r\nPassword: ").cw(ExpressionUtil.z(connection.D(), ".", "*")).cw("\r\n");
                                            if(connection.s() == 4 && ExpressionUtil.qV(connection.j()) && ExpressionUtil.qV(connection.D())) {
                                                log.cw("NTLM: User and password were not specified, using credentials from the credential cache.\r\n");
                                                if(statusCode == 401) {
                                                    log.cw("NTLM: The server requested authentication but credentials were not specified and none were found in credential cache.\r\n");
                                                }
                                            }

                                            if(connection.s() == 5) {
                                                log.cw("\r\nKerberos: ").cw(connection.TO("KerberosLog")).cw("\r\n");
                                            }

                                            // Sent headers go through RedactSensitive. The request
                                            // body is replaced by a notice when hideRequest is
                                            // set, and redacted as a body (isBody true) only when
                                            // redactRequestBody is set, which defaults to false.
                                            log.cw(RedactSensitive(connection.TO("SentHeaders")));
                                            byte[] bodyBytes = connection.B();
                                            if(bodyBytes != null) {
                                                if(hideRequest) {
                                                    log.cw("Request may contain sensitive data and has been redacted.");
                                                }else {
                                                    log.cw(redactRequestBody ? Redact(ExpressionUtil.lh(bodyBytes), true) : ExpressionUtil.lh(bodyBytes));
                                                }
                                            }

                                            log.cw("\r\n");
                                            LogWriter.Find(logFile).Log(3, log.ToString());
                                            // The same buffer is reused for the response entry
                                            // after q(0), so the request and response dumps go out
                                            // as two separate log calls.
                                            log.q(0);
                                            if(!ExpressionUtil.qV(connectionId)) {
                                                log.cw("[Connection: " + connectionId + "]\t");
                                            }

                                            log.cw("[Response]\r\n[HTTP Headers]\r\n").cw(connection.K()).cw("\r\n").cw(connection.a());
                                            // The response body is logged only when hideResponse
                                            // is off, always through RedactSensitive; the status
                                            // from K() and the headers from a() are logged
                                            // regardless.
                                            if(!hideResponse) {
                                                bodyBytes = connection.M();
                                                if(bodyBytes != null) {
                                                    log.cw(RedactSensitive(ExpressionUtil.lh(bodyBytes)));
                                                }
                                            }

                                            LogWriter.Find(logFile).Log(3, log.ToString());
                                        }
                                    }

                                    // The test entry is written from the finally block, so a
                                    // failed request is recorded too. WriteTestFileEntry reads the
                                    // status and headers straight from the connection.
                                    if(!ExpressionUtil.qV(generateTestFile)) {
                                        WriteTestFileEntry(connection, method);
                                    }

                                    // closeOnError starts false and is not set anywhere in this
                                    // class, so V() runs only when a failure occurs while the flag
                                    // is true.
                                    if(failed && closeOnError) {
                                        this.connection.V();
                                    }
                                }
                        }
                    }
            }

            private void HandleError(string message, bool readBody, System.Exception error) {
                // With readBody the failed response body is re-read from the connection through hE
                // into responseText. The test-file path passes false because responseText already
                // holds the scripted response.
                if(readBody) {
                    responseText = ExpressionUtil.hE(connection.M(), charset);
                }

                // ExecuteRules gets the body, then the encoding override or the response content
                // type, then the status as text, with "500" standing in when statusCode is 0 or
                // negative, then the configured paths and retry rules. A non-empty result replaces
                // every fallback message below.
                string errorMessage = NavigatorAdapter.ExecuteRules(responseText, !ExpressionUtil.qV(errorMessageEncoding) ? errorMessageEncoding : GetContentType(), statusCode > 0 ? statusCode + "" : "500", "", errorMessagePaths, errorCodePaths, retryRules);
                // retryEnabled starts true and is not changed in this class. Every check inside
                // throws ExecutionError, which callers can tell apart from the ConversionException
                // thrown at the end.
                if(retryEnabled) {
                    // Status 503 with no rule message, for example, throws ExecutionError("503",
                    // "Service Unavailable"); status 429 falls back to the original exception
                    // message instead of a fixed text.
                    if(statusCode == 429) {
                        throw new ExecutionError("429", (!ExpressionUtil.qV(errorMessage) ? errorMessage : message));
                    }

                    if(statusCode == 502) {
                        throw new ExecutionError("502", (!ExpressionUtil.qV(errorMessage) ? errorMessage : "Bad Gateway"));
                    }

                    if(statusCode == 503) {
                        throw new ExecutionError("503", (!ExpressionUtil.qV(errorMessage) ? errorMessage : "Service Unavailable"));
                    }

                    if(statusCode == 504) {
                        throw new ExecutionError("504", (!ExpressionUtil.qV(errorMessage) ? errorMessage : "Gateway Timeout"));
                    }

                    if(statusCode == 524) {
                        throw new ExecutionError("524", (!ExpressionUtil.qV(errorMessage) ? errorMessage : "A Timeout Occurred"));
                    }

                    // The not-connected case needs all three to match: that exact message, the
                    // status description, and status 32000.
                    if(message.Equals("Action impossible while not connected.") && statusDescription.Equals("Could not establish connection.") && statusCode == 32000) {
                        throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : statusDescription));
                    }

                    if(message.StartsWith("Connection failed: A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")) {
                        throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : statusDescription));
                    }

                    if(message.StartsWith("Connection failed: An existing connection was forcibly closed") || message.StartsWith("Connection failed: Connection reset by peer")) {
                        throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : statusDescription));
                    }

                    if(message.StartsWith("Connection Closed:")) {
                        throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : statusDescription));
                    }

                    // Only a WinsockException whose r() is one of the listed values is retried.
                    // Its message falls back first to statusDescription and then to the exception
                    // text.
                    if(error != null && error is WinsockException) {
                        WinsockException socketError = (WinsockException) error;
                        if(socketError.r() == 10035 || socketError.r() == 10052 || socketError.r() == 10054 || socketError.r() == 10060 || socketError.r() == 32000) {
                            string retryMessage = errorMessage;
                            if(ExpressionUtil.qV(retryMessage)) {
                                retryMessage = statusDescription;
                            }

                            if(ExpressionUtil.qV(retryMessage)) {
                                retryMessage = ExpressionUtil.ln(error);
                            }

                            throw new ExecutionError(statusCode + "", retryMessage);
                        }
                    }

                    // The configured retryStatusCodes are checked last within the retry block;
                    // with the empty default no code matches.
                    int[] codes = retryStatusCodes;
                    for(int i = 0; i < codes.Length; i++) {
                        int code = codes[i];
                        if(code == statusCode) {
                            throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : statusDescription));
                        }
                    }
                }

                // This message check runs whether or not retryEnabled is set. Each entry is
                // matched as a substring of the failure message, and the default empty array never
                // matches.
                string[] messages = retryMessages;
                for(int i = 0; i < messages.Length; i++) {
                    string retryText = messages[i];
                    if(message.Contains(retryText)) {
                        throw new ExecutionError(statusCode + "", (!ExpressionUtil.qV(errorMessage) ? errorMessage : message));
                    }
                }

                // Anything not classified as retryable ends as ConversionException, again
                // preferring the rule-derived message.
                throw new ConversionException(!ExpressionUtil.qV(errorMessage) ? errorMessage : message);
            }

            private void ParseResponseHeaders() {
                // Parsing runs only while the map is empty, so repeated GetContentType calls do
                // not append duplicates. In test mode headers placed by ValidateAgainstTestFile
                // also suppress it.
                if(responseHeaders.M() == 0 && !ExpressionUtil.qV(connection.a())) {
                    string[] lines = ExpressionUtil.qV(connection.a(), "\r\n");
                    for(int i = 0; i < lines.Length; i++) {
                        string line = lines[i];
                        // Lines without ": ", such as a status line, are skipped. The name is
                        // lowercased, Set-Cookie lines are left out, and repeated names are joined
                        // with commas, so "Vary: A" and "vary: B" give "vary" = "A,B".
                        if(line.IndexOf(": ") > -1) {
                            string value = StringUtil2.b(line, line.IndexOf(": ") + 2);
                            line = StringUtil2.i(line, 0, line.IndexOf(": "));
                            if(!StringUtil2.e(line, "Set-Cookie")) {
                                if(responseHeaders.ContainsKey(line.ToLower())) {
                                    value = responseHeaders.q(line.ToLower()) + "," + value;
                                }

                                responseHeaders.q(line.ToLower(), value);
                            }
                        }
                    }
                }
            }

            private string RedactSensitive(string text) {
                string redacted = (Redact(text, false));
                return redacted;
            }

            /// <summary>
            /// A fresh list built from sensitiveParams is passed to g with the text, the
            /// connection's I() value and the body flag. isBody is true only for the request body
            /// when redactRequestBody is on.
            /// </summary>
            private string Redact(string text, bool isBody) {
                ColumnList<string> names = new ColumnList<string>();
                names.Y((ICollection<string>) sensitiveParams);
                string redacted = ExpressionUtil.g(names, text, connection.I(), isBody);
                return redacted;
            }

            private void CreateBoundary() {
                // DateTime.Now.Ticks between fixed text makes each instance's boundary distinct.
                // boundaryBytes holds "--" + boundary encoded with charset; callers test only
                // boundary, so both fields must be changed together.
                boundary = "####MelmeTro.IHttpService." + System.Convert.ToString(System.DateTime.Now.Ticks) + ".MelmeTro.IHttpService####";
                boundaryBytes = ExpressionUtil.hO("--" + boundary, charset);
            }

            private void WriteTestFileEntry(NativeConnection conn, string method) {
                string existing = "";
                // An existing file is read as UTF-8. When it contains neither CRLF nor LF, the
                // method returns without writing anything, because the entry line numbers cannot
                // be computed without a known line break.
                bool fileExists = new FileInfoProvider(generateTestFile).a();
                if(fileExists) {
                    existing = ExpressionUtil.Y(generateTestFile, "utf-8");
                }

                string newline = "\r\n";
                if(existing.IndexOf("\r\n") == -1) {
                    if(existing.IndexOf("\n") > -1) {
                        newline = "\n";
                    }else {
                        if(fileExists) {
                            return;
                        }
                    }
                }

                int lineNumber = 1;
                int nextDataLineNumber = 1;
                string[] lines = new string[0];
                if(fileExists) {
                    lines = ExpressionUtil.qV(existing, newline);
                }

                CharBuffer output = new CharBuffer();
                foreach(string line in lines) {
                    if(lineNumber == nextDataLineNumber) {
                        string[] tokens = ExpressionUtil.qV(line, "|");
                        foreach(string token in tokens) {
                            if(token.ToLower().StartsWith("nextdata=")) {
                                nextDataLineNumber = ExpressionUtil.qE(StringUtil2.b(token, 9));
                            }
                        }
                    }

                    if(lineNumber == nextDataLineNumber) {
                        output.cw(line).cw(" | NextData=").cw(lines.Length + 3).cw(newline);
                    }else {
                        output.cw(line).cw(newline);
                    }

                    lineNumber++;
                }

                // Every flag starts false; with no options at all only request lines and response
                // lines are written.
                bool includeStatusCode = false;
                bool includeResponseHeaders = false;
                bool includeResponseLines = false;
                bool includeRequestHeaders = false;
                bool includeRequestLines = false;
                bool validateUrl = false;
                bool validateMethod = false;
                bool caseInsensitive = false;
                bool ignoreOrder = false;
                bool encodeRequest = false;
                bool encodeResponse = false;
                string[] options = new string[0];
                // Options are read lowercased and separated by commas. Empty items are ignored,
                // and any other unknown name throws before the file is touched.
                if(!ExpressionUtil.qV(generateTestFileParams)) {
                    options = ExpressionUtil.qV(generateTestFileParams.ToLower(), ",");
                }

                if(options.Length == 0) {
                    includeRequestLines = true;
                    includeResponseLines = true;
                }

                foreach(string option in options) {
                    if(option.Equals("statuscode")) {
                        includeStatusCode = true;
                    }else {
                        if(option.Equals("responseheaders")) {
                            includeResponseHeaders = true;
                        }else {
                            if(option.Equals("responselines")) {
                                includeResponseLines = true;
                            }else {
                                if(option.Equals("requestheaders")) {
                                    includeRequestHeaders = true;
                                }else {
                                    if(option.Equals("requestlines")) {
                                        includeRequestLines = true;
                                    }else {
                                        if(option.Equals("validateurl")) {
                                            validateUrl = true;
                                        }else {
                                            if(option.Equals("validatehttpmethod")) {
                                                validateMethod = true;
                                            }else {
                                                if(option.Equals("ignoreorder")) {
                                                    ignoreOrder = true;
                                                }else {
                                                    if(option.Equals("caseinsensitive")) {
                                                        caseInsensitive = true;
                                                    }else {
                                                        if(option.Equals("encoderequest")) {
                                                            encodeRequest = true;
                                                        }else {
                                                            if(option.Equals("encoderesponse")) {
                                                                encodeResponse = true;
                                                            }else {
                                                                if(!ExpressionUtil.qV(option)) {
                                                                    throw new ConversionException("Unknown GenerateHTTPTestFileParam: " + option);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                CharBuffer header = new CharBuffer();
                CharBuffer sections = new CharBuffer();
                if(fileExists) {
                    lineNumber += 2;
                }

                if(validateMethod) {
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    header.cw("ValidateHTTPMethod=").cw(method.ToUpper());
                }

                if(includeRequestHeaders && !hideRequest) {
                    CharBuffer sentHeaders = new CharBuffer();
                    if(!ExpressionUtil.qV(connection.g())) {
                        sentHeaders.cw("Accept: ").cw(connection.g()).cw(newline);
                    }

                    if(!ExpressionUtil.qV(connection.I())) {
                        sentHeaders.cw("Content-Type: ").cw(connection.I()).cw(newline);
                    }

                    if(!ExpressionUtil.qV(connection.Y())) {
                        sentHeaders.cw(connection.Y());
                    }

                    if(sentHeaders.b() > 0) {
                        lineNumber += 2;
                        if(header.b() > 0) {
                            header.cw(" | ");
                        }

                        int lineSpan = ExpressionUtil.B(sentHeaders.ToString().Trim(), false, newline, false).Length - 1;
                        header.cw("RequestHeaders=").cw(lineNumber).cw(",").cw(lineNumber + lineSpan);
                        sections.cw(newline + newline).cw(sentHeaders.ToString().Trim());
                        lineNumber += lineSpan;
                    }
                }

                if(includeRequestLines) {
                    // EncodeRequest stores the body through hc for postBytes or hA for postData;
                    // otherwise hE decodes postBytes and postData is the fallback.
                    string requestBody = null;
                    if(encodeRequest) {
                        if(postBytes != null) {
                            requestBody = ExpressionUtil.hc(postBytes);
                        }else {
                            requestBody = ExpressionUtil.hA(postData);
                        }
                    }else {
                        requestBody = ExpressionUtil.hE(postBytes, charset);
                        if(ExpressionUtil.qV(requestBody)) {
                            requestBody = postData;
                        }
                    }

                    // A non-empty, unhidden body records its range and a ValidateRequest type: XML
                    // when the trimmed text starts with "<", JSON for "{" or "[", TEXT otherwise.
                    // An empty or hidden body writes "RequestLines=-1,-1", which
                    // ValidateAgainstTestFile treats as no request check.
                    if(ExpressionUtil.qf(requestBody, "").Trim().Length > 0 && !hideRequest) {
                        lineNumber += 2;
                        if(header.b() > 0) {
                            header.cw(" | ");
                        }

                        int lineSpan = ExpressionUtil.B(ExpressionUtil.qf(requestBody, ""), false, newline, false).Length - 1;
                        header.cw("RequestLines=").cw(lineNumber).cw(",").cw(lineNumber + lineSpan);
                        sections.cw(newline + newline).cw(ExpressionUtil.qf(requestBody, ""));
                        lineNumber += lineSpan;
                        string requestType = "TEXT";
                        if(ExpressionUtil.qf(requestBody, "").Trim().StartsWith("<")) {
                            requestType = "XML";
                        }else {
                            if(ExpressionUtil.qf(requestBody, "").Trim().StartsWith("{") || ExpressionUtil.qf(requestBody, "").Trim().StartsWith("[")) {
                                requestType = "JSON";
                            }
                        }

                        if(header.b() > 0) {
                            header.cw(" | ");
                        }

                        header.cw("ValidateRequest=").cw(requestType);
                        if(encodeRequest) {
                            header.cw(" | ");
                            header.cw("EncodeRequest");
                        }
                    }else {
                        if(header.b() > 0) {
                            header.cw(" | ");
                        }

                        header.cw("RequestLines=-1,-1");
                    }
                }

                if(includeStatusCode) {
                    // The status is the second space-separated token of conn.K(), so a value
                    // shaped like "HTTP/1.1 404 Not Found" records "StatusCode=404"; with fewer
                    // than two tokens nothing is written.
                    string[] statusParts = ExpressionUtil.jo(conn.K(), true, " ");
                    if(statusParts.Length >= 2) {
                        if(header.b() > 0) {
                            header.cw(" | ");
                        }

                        header.cw("StatusCode=").cw(statusParts[1]);
                    }
                }

                if(includeResponseHeaders && !hideResponse) {
                    lineNumber += 2;
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    // Received headers are trimmed and counted with the file's newline; a hidden
                    // response skips both the header and the body sections.
                    string receivedHeaders = conn.a().Trim();
                    int lineSpan = ExpressionUtil.qV(receivedHeaders, newline).Length - 1;
                    header.cw("ResponseHeaders=").cw(lineNumber).cw(",").cw(lineNumber + lineSpan);
                    sections.cw(newline + newline).cw(receivedHeaders);
                    lineNumber += lineSpan;
                }

                if(includeResponseLines && !hideResponse) {
                    lineNumber += 2;
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    string responseBody = "";
                    if(encodeResponse) {
                        responseBody = ExpressionUtil.hc(conn.M());
                    }else {
                        responseBody = ExpressionUtil.lh(conn.M());
                    }

                    // The two replacements first collapse CRLF to LF and then expand every LF to
                    // CRLF, so the recorded body has uniform CRLF line breaks whatever the server
                    // sent.
                    responseBody = ExpressionUtil.jc(responseBody, "\r\n", "\n");
                    responseBody = ExpressionUtil.jc(responseBody, "\n", "\r\n");
                    int lineSpan = ExpressionUtil.qV(responseBody, newline).Length - 1;
                    header.cw("ResponseLines=").cw(lineNumber).cw(",").cw(lineNumber + lineSpan);
                    if(encodeResponse) {
                        header.cw(" | ");
                        header.cw("EncodeResponse");
                    }

                    sections.cw(newline + newline).cw(responseBody);
                    lineNumber += lineSpan;
                }

                if(ignoreOrder) {
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    header.cw("IgnoreOrder");
                }

                if(caseInsensitive) {
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    header.cw("CaseInsensitive");
                }

                if(validateUrl) {
                    if(header.b() > 0) {
                        header.cw(" | ");
                    }

                    // Any "|" in the url is written as %7C so it cannot split the pipe-separated
                    // header; ValidateAgainstTestFile turns %7C back into "|" when it reads the
                    // tokens.
                    header.cw("ValidateURL=").cw(ExpressionUtil.jc(conn.e(), "|", "%7C"));
                }

                if(fileExists) {
                    output.cw(newline + newline);
                }

                // The header line and all sections follow the copied old lines and separators, and
                // g receives the whole text together with the file path.
                output.cw(header.ToString()).cw(sections.ToString());
                ExpressionUtil.qq(generateTestFile);
                ExpressionUtil.g(output.ToString(), generateTestFile);
            }

            private void ValidateAgainstTestFile(string method) {
                // Newline detection matches the writer. Byte-data files always use CRLF, and a
                // file with no line breaks gets an empty newline, which skips header parsing
                // entirely and leaves every range at -1.
                string content = ExpressionUtil.Y(testFile, "utf-8");
                string newline = "\r\n";
                if(!testFileIsByteData && content.IndexOf("\r\n") == -1) {
                    if(content.IndexOf("\n") > -1) {
                        newline = "\n";
                    }else {
                        newline = "";
                    }
                }

                string requestType = "xml";
                int requestHeadersStart = -1;
                int requestHeadersEnd = -1;
                int responseHeadersStart = -1;
                int responseHeadersEnd = -1;
                int requestLinesStart = -1;
                int requestLinesEnd = -1;
                int responseLinesStart = -1;
                int responseLinesEnd = -1;
                string expectedStatus = "";
                string expectedUrl = "";
                string expectedMethod = "";
                bool caseSensitive = true;
                bool ignoreOrder = false;
                bool encodeRequest = false;
                bool encodeResponse = false;
                string[] lines = ExpressionUtil.B(content, false, newline, false);
                try {
                    if(newline.Length > 0) {
                        int lineIndex = 0;
                        int skipped = 0;
                        string[] tokens = null;
                        // The static nextDataLine counts which entry this call should use. With 0,
                        // the first line is used and, if it has a NextData token, the counter
                        // becomes 1. With 1, the walk jumps once through the first NextData to the
                        // second entry. Reaching an entry without NextData resets the counter, so
                        // entries cycle in order.
                        while(true) {
                            // A NextData target past the end of the file raises
                            // ConversionException, which the catch below turns into LogException
                            // after resetting the counter.
                            if(lineIndex >= lines.Length) {
                                throw new ConversionException("The working line: " + lineIndex + " is greater than file lines.");
                            }

                            tokens = ExpressionUtil.qV(lines[lineIndex], "|");
                            for(int i = 0; i < tokens.Length; i++) {
                                tokens[i] = ExpressionUtil.jc(tokens[i], "%7C", "|");
                            }

                            if(nextDataLine > 0 && skipped != nextDataLine && lines[lineIndex].ToLower().Contains("nextdata=")) {
                                foreach(string token in tokens) {
                                    if(token.ToLower().StartsWith("nextdata=")) {
                                        lineIndex = ExpressionUtil.qE(StringUtil2.b(token, 9)) - 1;
                                        skipped++;
                                        break;
                                    }
                                }
                            } else {
                                if(skipped == nextDataLine && lines[lineIndex].ToLower().Contains("nextdata=")) {
                                    nextDataLine++;
                                }else {
                                    ResetNextDataLine();
                                }
                                break;
                            }
                        }

                        // Range tokens hold 1-based inclusive "start,end" pairs, and a comma in
                        // the first position leaves the range at -1. The Substring offsets 15, 13,
                        // 14, 16, 16, 11, 12 and 19 are the lengths of the token names with their
                        // "=".
                        for(int i = 0; i < tokens.Length; i++) {
                            tokens[i] = tokens[i].Trim();
                            if(tokens[i].ToLower().StartsWith("requestheaders=")) {
                                tokens[i] = tokens[i].Substring(15);
                                if(tokens[i].IndexOf(",") > 0 && tokens[i].IndexOf(",") < tokens[i].Length) {
                                    requestHeadersStart = ExpressionUtil.qE(tokens[i].Substring(0, tokens[i].IndexOf(",")));
                                    requestHeadersEnd = ExpressionUtil.qE(tokens[i].Substring(tokens[i].IndexOf(",") + 1));
                                }
                            }else {
                                if(tokens[i].ToLower().StartsWith("requestlines=")) {
                                    tokens[i] = tokens[i].Substring(13);
                                    if(tokens[i].IndexOf(",") > 0 && tokens[i].IndexOf(",") < tokens[i].Length) {
                                        requestLinesStart = ExpressionUtil.qE(tokens[i].Substring(0, tokens[i].IndexOf(",")));
                                        requestLinesEnd = ExpressionUtil.qE(tokens[i].Substring(tokens[i].IndexOf(",") + 1));
                                    }
                                }else {
                                    if(tokens[i].ToLower().StartsWith("responselines=")) {
                                        tokens[i] = tokens[i].Substring(14);
                                        if(tokens[i].IndexOf(",") > 0 && tokens[i].IndexOf(",") < tokens[i].Length) {
                                            responseLinesStart = ExpressionUtil.qE(tokens[i].Substring(0, tokens[i].IndexOf(",")));
                                            responseLinesEnd = ExpressionUtil.qE(tokens[i].Substring(tokens[i].IndexOf(",") + 1));
                                        }
                                    }else {
                                        if(tokens[i].ToLower().StartsWith("responseheaders=")) {
                                            tokens[i] = tokens[i].Substring(16);
                                            if(tokens[i].IndexOf(",") > 0 && tokens[i].IndexOf(",") < tokens[i].Length) {
                                                responseHeadersStart = ExpressionUtil.qE(tokens[i].Substring(0, tokens[i].IndexOf(",")));
                                                responseHeadersEnd = ExpressionUtil.qE(tokens[i].Substring(tokens[i].IndexOf(",") + 1));
                                            }
                                        }else {
                                            if(tokens[i].ToLower().StartsWith("validaterequest=")) {
                                                requestType = tokens[i].Substring(16);
                                            }else {
                                                if(tokens[i].ToLower().Equals("caseinsensitive")) {
                                                    caseSensitive = false;
                                                }else {
                                                    if(tokens[i].ToLower().Equals("ignoreorder")) {
                                                        ignoreOrder = true;
                                                    }else {
                                                        if(tokens[i].ToLower().Equals("encoderequest")) {
                                                            encodeRequest = true;
                                                        }else {
                                                            if(tokens[i].ToLower().Equals("encoderesponse")) {
                                                                encodeResponse = true;
                                                            }else {
                                                                if(tokens[i].ToLower().StartsWith("statuscode=")) {
                                                                    expectedStatus = tokens[i].Substring(11);
                                                                }else {
                                                                    if(tokens[i].ToLower().StartsWith("validateurl=")) {
                                                                        expectedUrl = tokens[i].Substring(12);
                                                                    }else {
                                                                        if(tokens[i].ToLower().StartsWith("validatehttpmethod=")) {
                                                                            expectedMethod = tokens[i].Substring(19);
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    CharBuffer expectedRequest = new CharBuffer();
                    CharBuffer expectedResponse = new CharBuffer();
                    bool hasRequestLines = false;
                    // URL checks compare the part before "?" exactly, after qW on both sides.
                    // Query parameters are compared as collections: the counts must match and
                    // every expected parameter must appear in the submitted list, so "?x=1&y=2"
                    // matches "?y=2&x=1".
                    if(!ExpressionUtil.qV(expectedUrl)) {
                        ItemList2<string> submittedParams = new ItemList2<string>();
                        ItemList2<string> expectedParams = new ItemList2<string>();
                        string expectedBase = expectedUrl;
                        string submittedBase = url;
                        if(expectedUrl.IndexOf('?') > 0 && expectedUrl.Length > expectedUrl.IndexOf('?')) {
                            string query = StringUtil2.b(expectedUrl, expectedUrl.IndexOf('?') + 1);
                            expectedParams = ExpressionUtil.hW(ExpressionUtil.qV(query, "&"));
                            for(int i = 0; i < expectedParams.V(); i++) {
                                if(!ExpressionUtil.qV(expectedParams.n(i))) {
                                    expectedParams.C(ExpressionUtil.qW((string) expectedParams[i]), i);
                                }else {
                                    expectedParams.q(i);
                                }
                            }

                            expectedBase = StringUtil2.i(expectedUrl, 0, expectedUrl.IndexOf('?'));
                        }

                        if(submittedBase.IndexOf('?') > 0 && submittedBase.Length > submittedBase.IndexOf('?')) {
                            string query = StringUtil2.b(submittedBase, submittedBase.IndexOf('?') + 1);
                            submittedParams = ExpressionUtil.hW(ExpressionUtil.qV(query, "&"));
                            for(int i = 0; i < submittedParams.V(); i++) {
                                if(!ExpressionUtil.qV(submittedParams.n(i))) {
                                    submittedParams.C(ExpressionUtil.qW((string) submittedParams[i]), i);
                                }else {
                                    submittedParams.q(i);
                                }
                            }

                            submittedBase = StringUtil2.i(submittedBase, 0, submittedBase.IndexOf('?'));
                        }

                        if(!ExpressionUtil.qW(submittedBase).Equals(ExpressionUtil.qW(expectedBase))) {
                            throw new ConversionException("The submitted url does not match the expected url.\r\nSubmitted " + url + ".\r\nExpected " + expectedUrl + ".\r\nResponse Lines: [" + responseLinesStart + ", " + responseLinesEnd + "]");
                        }

                        if(submittedParams.V() != expectedParams.V()) {
                            throw new ConversionException("The number of submitted parameters does not match the expected parameters.\r\nSubmitted " + url + ".\r\nExpected " + expectedUrl);
                        }

                        CharBuffer missing = new CharBuffer();
                        for(int i = 0; i < expectedParams.V(); i++) {
                            if(!submittedParams.Contains(expectedParams.n(i))) {
                                missing.cw(((missing.b() > 0 ? "&" : "") + expectedParams.n(i)));
                            }
                        }

                        if(missing.b() > 0) {
                            throw new ConversionException("The submitted parameters do not match the expected parameters.\r\nMissing parameters include " + missing.ToString() + ".");
                        }
                    }

                    // The method checked is the one passed in, before any querystring rewrite,
                    // since the test-file path never reaches that code; the match uses
                    // StringUtil2.e.
                    if(!ExpressionUtil.qV(expectedMethod)) {
                        if(!StringUtil2.e(expectedMethod, method)) {
                            throw new ConversionException("The submitted method does not match the expected method. Submitted " + method + ". Expected " + expectedMethod + ".");
                        }
                    }

                    if(requestHeadersEnd > -1 || requestHeadersStart > -1) {
                        if(requestHeadersEnd > (requestHeadersEnd - 1) && (requestHeadersEnd - 1) > -1 && requestHeadersEnd <= lines.Length) {
                            // Actual headers come from acceptType, contentType and requestHeaders.
                            // Each file line splits at its first ":" and the value is trimmed; a
                            // listed name must exist with an exactly equal value, while extra
                            // actual headers not in the file are allowed.
                            RenameMap<string, string> actualHeaders = new RenameMap<string, string>();
                            if(!ExpressionUtil.qV(acceptType)) {
                                actualHeaders.X("Accept", acceptType);
                            }

                            if(!ExpressionUtil.qV(contentType)) {
                                actualHeaders.X("Content-Type", contentType);
                            }

                            PIN headerNames = requestHeaders.o();
                            while(headerNames.cm()) {
                                string headerName = (string) headerNames.OZ();
                                actualHeaders.X(headerName, (string) requestHeaders.q(headerName));
                            }

                            for(int i = requestHeadersStart - 1; i < requestHeadersEnd; i++) {
                                string line = lines[i];
                                string name = StringUtil2.i(line, 0, line.IndexOf(":"));
                                string value = StringUtil2.b(line, line.IndexOf(":") + 1).Trim();
                                if(actualHeaders.ContainsKey(name)) {
                                    if(!actualHeaders.h(name).Equals(value)) {
                                        throw new ConversionException("The request header (" + name + ") value does not match: \r\nExpected: " + value + "\r\nActual: " + actualHeaders.h(name));
                                    }
                                }else {
                                    throw new ConversionException("The request header was not found in the request: " + name);
                                }
                            }
                        }else {
                            throw new ConversionException("There is a problem with the test. Please make sure the RequestHeaders are set properly.");
                        }
                    }

                    if(requestLinesEnd > -1 || requestLinesStart > -1) {
                        hasRequestLines = true;
                        // Expected request lines are joined with CRLF after each line unless the
                        // file holds byte data, in which case the lines are concatenated as they
                        // are.
                        if(requestLinesEnd > (requestLinesStart - 1) && (requestLinesStart - 1) > -1 && requestLinesEnd <= lines.Length) {
                            for(int i = requestLinesStart - 1; i < requestLinesEnd; i++) {
                                expectedRequest.cw(lines[i]);
                                if(!testFileIsByteData) {
                                    expectedRequest.cw("\r\n");
                                }
                            }
                        }else {
                            throw new ConversionException("There is a problem with the test. Please make sure the RequestLines are set properly.");
                        }
                    }

                    if(responseHeadersEnd > -1 || responseHeadersStart > -1) {
                        // Each expected response header is stored lowercased in responseHeaders
                        // and passed to t on the connection, so GetContentType sees it. A
                        // malformed line becomes the ResponseHeaders error.
                        if(responseHeadersEnd > (responseHeadersStart - 1) && (responseHeadersStart - 1) > -1 && responseHeadersEnd <= lines.Length) {
                            for(int i = responseHeadersStart - 1; i < responseHeadersEnd; i++) {
                                string line = lines[i];
                                try {
                                    string name = StringUtil2.i(line, 0, line.IndexOf(": "));
                                    string value = StringUtil2.b(line, line.IndexOf(": ") + 2);
                                    responseHeaders.q(name.ToLower(), value);
                                    connection.t(name.ToLower(), value);
                                } catch(System.Exception) {
                                    throw new ConversionException("There is a problem with the test. Please make sure the ResponseHeaders are specified properly.");
                                }
                            }
                        }else {
                            throw new ConversionException("There is a problem with the test. Please make sure the ResponseHeaders are set properly.");
                        }
                    }

                    if(responseLinesEnd > -1 || responseLinesStart > -1) {
                        if(responseLinesEnd > (responseLinesStart - 1) && (responseLinesStart - 1) > -1 && responseLinesEnd <= lines.Length) {
                            for(int i = responseLinesStart - 1; i < responseLinesEnd; i++) {
                                expectedResponse.cw(lines[i]);
                                if(!testFileIsByteData) {
                                    expectedResponse.cw("\r\n");
                                }
                            }
                        }else {
                            throw new ConversionException("There is a problem with the test. Please make sure the ResponseLines are set properly.");
                        }
                    }

                    string expectedText = expectedRequest.ToString();
                    // A request check requires a body. postBytes is turned into postData through
                    // lh when only bytes were given, so every comparison below can work on
                    // postData.
                    if(hasRequestLines) {
                        if(ExpressionUtil.qV(postData) && postBytes == null) {
                            throw new ConversionException("Component failed to submit postdata when postdata was expected.");
                        }

                        if(postData == null && postBytes != null) {
                            postData = ExpressionUtil.lh(postBytes);
                        }

                        // The url type applies qW to both sides and then continues as a text
                        // comparison.
                        if(requestType.ToLower().Equals("url")) {
                            expectedText = ExpressionUtil.qW(expectedText.Trim());
                            postData = ExpressionUtil.qW(postData.Trim());
                            requestType = "text";
                        }

                        // XML and JSON are loaded into trees and compared from the root; XML
                        // starts at "/[1]" and JSON at "/". The caseinsensitive and ignoreorder
                        // tokens from the header line steer the recursive comparisons.
                        if(requestType.ToLower().Equals("xml")) {
                            WriterOptions submittedXml = new WriterOptions();
                            WriterOptions expectedXml = new WriterOptions();
                            submittedXml.rD("ResolveXPathOnSet=false");
                            expectedXml.rD("ResolveXPathOnSet=false");
                            submittedXml.rJ(postData);
                            expectedXml.rJ(expectedText);
                            submittedXml.rT("/[1]");
                            expectedXml.rT("/[1]");
                            CompareXml(submittedXml, expectedXml, caseSensitive, ignoreOrder);
                        }else {
                            if(requestType.ToLower().Equals("json")) {
                                JsonNode submittedJson = new JsonNode();
                                JsonNode expectedJson = new JsonNode();
                                submittedJson.Q(postData);
                                expectedJson.Q(expectedText);
                                submittedJson.g("/");
                                expectedJson.g("/");
                                CompareJson(submittedJson, expectedJson, caseSensitive, ignoreOrder);
                            }else {
                                // NDJSON splits both sides on "\n" through jo, requires equal line
                                // counts, and compares each pair of lines as a separate JSON
                                // document.
                                if(requestType.ToLower().Equals("ndjson")) {
                                    string[] submittedLines = ExpressionUtil.jo(postData, true, "\n");
                                    string[] expectedLines = ExpressionUtil.jo(expectedText, true, "\n");
                                    if(submittedLines.Length != expectedLines.Length) {
                                        throw new ConversionException("Unable to validate NDJSON request.  The number of submitted lines does not match the number of lines in the file.");
                                    }

                                    for(int i = 0; i < submittedLines.Length; i++) {
                                        JsonNode submittedJson = new JsonNode();
                                        JsonNode expectedJson = new JsonNode();
                                        submittedJson.Q(submittedLines[i]);
                                        expectedJson.Q(expectedLines[i]);
                                        submittedJson.g("/");
                                        expectedJson.g("/");
                                        CompareJson(submittedJson, expectedJson, caseSensitive, ignoreOrder);
                                    }
                                }else {
                                    // Text compares the submitted body, encoded like the writer
                                    // when EncodeRequest is set, with the expected text. The
                                    // expected text is trimmed unless the file holds byte data.
                                    if(requestType.ToLower().Equals("text")) {
                                        string submittedText = null;
                                        if(encodeRequest) {
                                            if(postBytes != null) {
                                                submittedText = ExpressionUtil.hc(postBytes);
                                            }else {
                                                submittedText = ExpressionUtil.hA(postData.Trim());
                                            }
                                        }else {
                                            submittedText = ExpressionUtil.hE(postBytes, charset);
                                            if(ExpressionUtil.qV(submittedText)) {
                                                submittedText = postData.Trim();
                                            }
                                        }

                                        string compareText = expectedText;
                                        if(!testFileIsByteData) {
                                            compareText = compareText.Trim();
                                        }

                                        if(!compareText.Equals(submittedText)) {
                                            throw new ConversionException("The submitted request text does not match the expected request text.\r\nSubmitted: " + submittedText + ".\r\nExpected: " + expectedText.Trim());
                                        }
                                    }else {
                                        throw new ConversionException("Unable to validate a request of type " + requestType + ". Only XML, JSON, NDJSON, URL and TEXT are currently supported.");
                                    }
                                }
                            }
                        }
                    }

                    // The response is taken from the file. EncodeResponse makes hm produce the
                    // bytes; otherwise lk is used.
                    responseText = expectedResponse.ToString();
                    if(encodeResponse) {
                        responseBytes = ExpressionUtil.hm(responseText);
                    }else {
                        responseBytes = ExpressionUtil.lk(responseText);
                    }

                    if(listener != null) {
                        if(!ExpressionUtil.qV(expectedStatus)) {
                            ((IOutputSink) listener).OnStatusLine(httpVersion, ExpressionUtil.qq(expectedStatus, 200), "");
                        }

                        // Chunks of at most 1024 bytes are sent to the listener. 2500 bytes give
                        // chunks of 1024, 1024 and 452, after which the completion callback fires.
                        int chunkStart = 0;
                        int position = 0;
                        while(position < responseBytes.Length) {
                            chunkStart = position;
                            position += position + 1024 < responseBytes.Length ? 1024 : responseBytes.Length - position;
                            byte[] chunk = new byte[(position - chunkStart)];
                            for(int j = 0; j < chunk.Length; j++) {
                                chunk[j] = responseBytes[chunkStart + j];
                            }

                            ((IOutputSink) listener).OnChunkReceived(1, (position - chunkStart), 10, chunk);
                        }

                        ((IOutputSink) listener).OnCompleted(1);
                    }

                    // The expected status becomes statusCode, defaulting to 200 when unparsable.
                    // Any value not starting with "2" goes to HandleError without re-reading a
                    // body, so "StatusCode=503" throws ExecutionError "503" while retry is
                    // enabled.
                    if(!ExpressionUtil.qV(expectedStatus)) {
                        statusCode = ExpressionUtil.qq(expectedStatus, 200);
                        if(!expectedStatus.StartsWith("2")) {
                            string errorText = "HTTP protocol error: " + expectedStatus;
                            HandleError(errorText, false, null);
                        }
                    }
                } catch(ExecutionError executionError) {
                    // An ExecutionError passes through unchanged and keeps nextDataLine. Any other
                    // exception resets the counter so the next call starts at the first entry, and
                    // is rewrapped as LogException carrying only its message.
                    throw executionError;
                } catch(System.Exception ex) {
                    ResetNextDataLine();
                    throw new LogException("Validate HTTP Request", ex.Message);
                }
            }

            private void CompareXml(WriterOptions submitted, WriterOptions expected, bool caseSensitive, bool ignoreOrder) {
                // Checks run in the order of their messages: element names and prefixes, honoring
                // the case flag, then child count and attribute count, then each attribute in
                // index order. Attribute values must always match exactly.
                if(!((caseSensitive || expected.n().ToLower().Equals(submitted.n().ToLower())) && (!caseSensitive || expected.n().Equals(submitted.n())))) {
                    throw new ConversionException("Element names do not match. Expected " + expected.n() + " but found " + submitted.n());
                }

                if(!((caseSensitive || expected.M().ToLower().Equals(submitted.M().ToLower())) && (!caseSensitive || expected.M().Equals(submitted.M())))) {
                    throw new ConversionException("Prefixes do not match. For element " + expected.n() + " expected prefix " + expected.M() + " but found " + submitted.M());
                }

                if(!(expected.p() == submitted.p())) {
                    throw new ConversionException("Children count does not match for element " + expected.n() + ".");
                }

                if(!(expected.C() == submitted.C())) {
                    throw new ConversionException("Attribute count does not match for element " + expected.n() + ".");
                }

                for(int i = 0; i < expected.C(); i++) {
                    if(!((caseSensitive && expected.u(i).Equals(submitted.u(i))) || (!caseSensitive && expected.u(i).ToLower().Equals(submitted.u(i).ToLower())))) {
                        throw new ConversionException("Attributes do not match for element " + expected.n() + ". Expected attribute named " + expected.u(i) + " but instead found " + submitted.u(i) + ".");
                    }

                    if(!((caseSensitive && expected.n(i).Equals(submitted.n(i))) || (!caseSensitive && expected.n(i).ToLower().Equals(submitted.n(i).ToLower())))) {
                        throw new ConversionException("Attribute prefixes do not match for element " + expected.n() + " attribute " + expected.u(i) + ". Expected prefix " + expected.n(i) + " but instead found " + submitted.n(i) + ".");
                    }

                    if(!(expected.rL(i).Equals(submitted.rL(i)))) {
                        throw new ConversionException("Attribute values do not match for element " + expected.n() + " attribute " + expected.u(i) + ". Expected value " + expected.rL(i) + " but instead found " + submitted.rL(i) + ".");
                    }
                }

                // An expected element value of "*" accepts any submitted value; any other value
                // must match exactly, whatever the case flag.
                if(!(expected.V().Equals("*") || expected.V().Equals(submitted.V()))) {
                    throw new ConversionException("Element values do not match. Expected element " + expected.n() + " to have value " + expected.V() + ", but instead found " + submitted.V() + ".");
                }

                // Both cursors move to child i + 1 and are restored to the parent paths after each
                // recursive call, so the next sibling resolves from the right place. The submitted
                // child count is read before moving.
                for(int i = 0; i < expected.p(); i++) {
                    string expectedPath = expected.o();
                    string submittedPath = submitted.o();
                    expected.rT(expectedPath + "/[" + (i + 1) + "]");
                    int childCount = submitted.p();
                    submitted.rT(submittedPath + "/[" + (i + 1) + "]");
                    // With ignoreOrder, a submitted child whose name differs from the expected one
                    // is replaced by the first submitted sibling whose name qD accepts; if none
                    // exists the comparison fails.
                    if(ignoreOrder && !ExpressionUtil.qD(submitted.n(), expected.n())) {
                        bool found = false;
                        for(int j = 0; j < childCount; j++) {
                            submitted.rT(submittedPath + "/[" + (j + 1) + "]");
                            if(ExpressionUtil.qD(submitted.n(), expected.n())) {
                                found = true;
                                break;
                            }
                        }

                        if(!found) {
                            throw new ConversionException("Element name not found in submitted xml. Expected " + expected.n() + " but could not find it.");
                        }
                    }

                    CompareXml(submitted, expected, caseSensitive, ignoreOrder);
                    expected.rT(expectedPath);
                    submitted.rT(submittedPath);
                }
            }

            private void CompareJson(JsonNode submitted, JsonNode expected, bool caseSensitive, bool ignoreOrder) {
                // Names honor the case flag, while the child count and the values must match
                // exactly. The mismatch message includes w() from both sides to show the data
                // involved.
                if(!((caseSensitive || expected.E().ToLower().Equals(submitted.E().ToLower())) && (!caseSensitive || expected.E().Equals(submitted.E())))) {
                    throw new ConversionException("Element names do not match. Expected " + expected.E() + " but found " + submitted.E());
                }

                if(!(expected.i() == submitted.i())) {
                    throw new ConversionException("Children count does not match for element " + expected.E() + ".\r\n" + "File Input Data: " + expected.w() + ".\r\nProvider Input Data: " + submitted.w() + ".\r\n");
                }

                if(!(expected.U().Equals(submitted.U()))) {
                    throw new ConversionException("Element values do not match. Expected element " + expected.E() + " to have value " + expected.U() + ", but instead found " + submitted.U() + ".");
                }

                for(int i = 0; i < expected.i(); i++) {
                    string path = expected.D();
                    expected.g(path + "/[" + (i + 1) + "]");
                    submitted.g(path + "/[" + (i + 1) + "]");
                    // With ignoreOrder, a name mismatch, or two unnamed items whose values differ,
                    // starts a scan of the submitted siblings. The first sibling that gP matches
                    // by name must have an equal value, or the comparison fails.
                    if(ignoreOrder && (!TextEncoding2.gP(submitted.E(), expected.E()) || (submitted.E().Equals("") && expected.E().Equals("") && !ExpressionUtil.qD(submitted.U(), expected.U())))) {
                        submitted.g(path);
                        for(int j = 0; j < submitted.i(); j++) {
                            submitted.g(path + "/[" + (j + 1) + "]");
                            if(TextEncoding2.gP(submitted.E(), expected.E())) {
                                if(!ExpressionUtil.qD(submitted.U(), expected.U())) {
                                    throw new ConversionException("Element values do not match. Expected element " + expected.E() + " to have value " + expected.U() + ", but instead found " + submitted.U() + ".");
                                }

                                break;
                            }

                            submitted.g(path);
                        }
                    }

                    CompareJson(submitted, expected, caseSensitive, ignoreOrder);
                    expected.g(path);
                    submitted.g(path);
                }
            }

            private string BuildMultipartBody(OrderedMap fields) {
                CharBuffer body = new CharBuffer();
                PIN names = fields.o();
                while(names.cm()) {
                    string name = (string) names.OZ();
                    object value = fields.q(name);
                    // Each part is CRLF, the Content-Disposition line, a base64 transfer-encoding
                    // line only for byte[] values, a blank line, the value (byte[] through hc),
                    // CRLF, and the boundary text decoded from boundaryBytes. That ending boundary
                    // is the delimiter the next part or the closing "--" follows.
                    string part = "Content-Disposition: form-data; name=\"" + name + "\"\r\n" + (value is byte[] ? "Content-Transfer-Encoding: base64\r\n" : "") + "\r\n";
                    if(ExpressionUtil.qV(boundary)) {
                        CreateBoundary();
                    }

                    body.cw("\r\n");
                    body.cw(part);
                    body.cw((value is byte[] ? ExpressionUtil.hc((byte[]) value) : (string) value));
                    body.cw("\r\n");
                    body.cw(ExpressionUtil.hE(boundaryBytes, charset));
                }

                string text = body.ToString();
                return text;
            }

            public static void CloseConnection(string key) {
                // The entry is removed from the pool under the lock. The connection is released
                // outside it, and failures from U(false) or Dispose are swallowed so removal still
                // completes.
                if(key != null && connectionPool.ContainsKey(key)) {
                    CacheEntry entry = null;
                    lock(connectionPool) {
                        entry = connectionPool.h(key);
                        connectionPool.b(key);
                    }

                    if(entry != null && entry.Connection != null) {
                        try {
                            entry.Connection.U(false);
                            entry.Connection.Dispose();
                            // Connection is nulled on the entry so anything still holding the
                            // CacheEntry can see it no longer has a live connection.
                            entry.Connection = null;
                        } catch (System.Exception) {
                        }
                    }
                }
            }

            /// <summary>
            /// Only the pool bookkeeping is cleared, not the connection. After this IsConnected
            /// reports false, so a later Reset disposes the connection as if it were private.
            /// </summary>
            private void ClearPooledState() {
                poolKey = null;
                usesPool = false;
                cacheEntry = null;
            }

            /// <summary>
            /// Fields are joined as name=value with "&amp;", in the map's order. byte[] values go
            /// through hc and strings through qp. A ConversionException during conversion leaves
            /// "name=" with no value rather than failing the request.
            /// </summary>
            private static string BuildQueryString(OrderedMap fields) {
                CharBuffer query = new CharBuffer();
                PIN names = fields.o();
                while(names.cm()) {
                    string name = (string) names.OZ();
                    object value = fields.q(name);
                    if(query.b() > 0) {
                        query.cw("&");
                    }

                    query.cw(name);
                    query.cw("=");
                    try {
                        query.cw((value is byte[] ? ExpressionUtil.hc((byte[]) value) : ExpressionUtil.qp((string) value)));
                    } catch(ConversionException) {
                    }
                }

                string text = query.ToString();
                return text;
            }

            /// <summary>
            /// Returns a new array of the requested size holding the leading bytes of source.
            /// Growing pads with zeros and shrinking truncates, so the callers resize first and
            /// then fill the new tail with CopyInto.
            /// </summary>
            private static byte[] Resize(byte[] source, int size) {
                byte[] resized = new byte[size];
                int count = (size < source.Length) ? size : source.Length;
                for(int i = 0; i < count; i++) {
                    resized[i] = source[i];
                }

                byte[] result = resized;
                return result;
            }

            /// <summary>
            /// Copies as many bytes as fit after offset. A 10-byte target, offset 8 and a 5-byte
            /// source copy 2 bytes; the callers resize exactly, so nothing is cut there.
            /// </summary>
            private static void CopyInto(byte[] source, byte[] target, int offset) {
                int count = target.Length - offset;
                count = (count < source.Length) ? count : source.Length;
                for(int i = 0; i < count; i++) {
                    target[offset + i] = source[i];
                }
            }

            /// <summary>
            /// Maps verbosity to TO's LogLevel: 1 or less gives 0, 2 gives 1, 3 gives 2, and 4 or
            /// more gives 3.
            /// </summary>
            private static int ToLogLevel(int level) {
                int result;
                if(level <= 1) {
                    result = 0;
                }else {
                    if(level == 2) {
                        result = 1;
                    }else {
                        if(level == 3) {
                            result = 2;
                        }else {
                            result = 3;
                        }
                    }
                }

                return result;
            }

            /// <summary>
            /// The reverse mapping for Kerberos log levels: 0 or less gives 1, 1 gives 2, 2 gives
            /// 3, and 3 or more gives 4, so ToLogVerbosity(ToLogLevel(3)) is 3.
            /// </summary>
            private static int ToLogVerbosity(int level) {
                int result;
                if(level <= 0) {
                    result = 1;
                }else {
                    if(level == 1) {
                        result = 2;
                    }else {
                        if(level == 2) {
                            result = 3;
                        }else {
                            result = 4;
                        }
                    }
                }

                return result;
            }

            /// <summary>
            /// Static and shared by every instance; it advances in ValidateAgainstTestFile and is
            /// reset on a test-file change, on reaching the last entry, and on a validation error.
            /// </summary>
            private static int nextDataLine = 0;
            private static string lastTestFile = "";
            /// <summary>
            /// Each handler first relays the callback to the owner's listener, cast to IOutputSink,
            /// when one is set, and then updates the owner's fields. The listener therefore sees
            /// the event before the owner's status fields change, except in OnBodyReceived, where
            /// the acceptance decision comes first.
            /// </summary>
            internal sealed class ConnectionEventForwarder : ConnectionBase, IOutputSink {
                private HttpTestClient owner;

                public ConnectionEventForwarder(HttpTestClient client) {
                    owner = client;
                }

                public void OnStatusReceived(int code, string description) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnStatusReceived(code, description);
                    }

                    // Status code and description are copied onto the owner; HandleError reads
                    // both to pick a retry classification and a fallback message.
                    owner.statusCode = code;
                    owner.statusDescription = description;
                    Notify();
                }

                public void OnProgress(string text, int value, string detail) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnProgress(text, value, detail);
                    }

                    Notify();
                }

                public void OnError(int code, string description) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnError(code, description);
                    }

                    // Runs ClearPooledState only for an instance that is already unpooled, so a
                    // pooled instance keeps its pool membership after an error callback.
                    if(!owner.IsConnected()) {
                        owner.ClearPooledState();
                    }
                }

                public void OnCompleted(int code) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnCompleted(code);
                    }

                    Notify();
                }

                public void OnErrorDetail(int code, string description) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnErrorDetail(code, description);
                    }

                    // The owner's status is overwritten only when ExpressionUtil.r() returns
                    // false.
                    if(!ExpressionUtil.r()) {
                        owner.statusCode = code;
                        owner.statusDescription = description;
                    }

                    Notify();
                }

                public void OnRequestHeader(string name, string value) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnRequestHeader(name, value);
                    }

                    Notify();
                }

                public void OnReconnect(string location, bool[] accept) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnReconnect(location, accept);
                    }

                    // accept[0] is set to true only while IsOpen holds. The collected response
                    // headers and cookies are then cleared, so the follow-up response does not
                    // merge with the earlier one.
                    if(owner.IsOpen()) {
                        accept[0] = true;
                        owner.responseHeaders.Clear();
                        owner.responseCookies.Clear();
                    }

                    Notify();
                }

                public void OnCookieSet(string name, string value, string expires, string domain, string path, bool secure) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnCookieSet(name, value, expires, domain, path, secure);
                    }

                    // Attributes are appended in a fixed order, so value "abc" with path "/" and
                    // secure gives "abc; path=/; secure". A repeated cookie name turns the stored
                    // string into a NodeList holding every value received.
                    string cookie = value;
                    if(!ExpressionUtil.qV(expires)) {
                        cookie = cookie + "; expires=" + expires;
                    }

                    if(!ExpressionUtil.qV(domain)) {
                        cookie = cookie + "; domain=" + domain;
                    }

                    if(!ExpressionUtil.qV(path)) {
                        cookie = cookie + "; path=" + path;
                    }

                    if(secure) {
                        cookie += "; secure";
                    }

                    if(owner.responseCookies.ContainsKey(name)) {
                        if(owner.responseCookies.q(name) is NodeList) {
                            ((NodeList) owner.responseCookies.q(name)).Add(cookie);
                        }else {
                        	NodeList values = new NodeList();
                            values.Add((string) owner.responseCookies.q(name));
                            values.Add(cookie);
                            owner.responseCookies.Remove(name);
                            owner.responseCookies.q(name, values);
                        }
                    }else {
                        owner.responseCookies.q(name, cookie);
                    }

                    Notify();
                }

                public void OnStatusLine(string version, int code, string description) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnStatusLine(version, code, description);
                    }

                    // httpVersion is what ValidateAgainstTestFile passes to the listener's
                    // status-line callback in test mode; it starts as "1.1".
                    owner.httpVersion = version;
                    owner.statusCode = code;
                    owner.statusDescription = description;
                    Notify();
                }

                public void OnStatusReceivedCode(int code) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnStatusReceivedCode(code);
                    }

                    Notify();
                }

                public void OnChunkReceived(int direction, long length, int percent, byte[] data) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnChunkReceived(direction, length, percent, data);
                    }

                    Notify();
                }

                public void OnHeaderRead(string text) {
                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnHeaderRead(text);
                    }

                    Notify();
                }

                public void OnBodyReceived(byte[] certificate, string fingerprint, string status, string errors, bool[] accept) {
                    try {
                        // CertificateValidator decides acceptance from the configured sslCert, the
                        // log file, the certificate and the incoming flag; any exception from it
                        // rejects the certificate. The listener is called afterwards and sees the
                        // decision already made.
                        accept[0] = CertificateValidator.ValidateCertificate(owner.sslCert, owner.logFile, certificate, accept[0]);
                    } catch (System.Exception) {
                        accept[0] = false;
                    }

                    if(owner.listener != null) {
                        ((IOutputSink) owner.listener).OnBodyReceived(certificate, fingerprint, status, errors, accept);
                    }

                    owner.serverCertificate = certificate;
                    owner.serverCertificateStatus = status;
                    owner.serverCertificateFingerprint = fingerprint;
                    Notify();
                }

                private void Notify() {
                }

                public void OnKerberosLog(int level, string message, string source) {
                    // Only messages whose source matches "Kerberos" through StringUtil2.e are
                    // written, and only when a log file is configured; the level is converted with
                    // ToLogVerbosity.
                    if(!ExpressionUtil.qV(owner.logFile) && source != null && StringUtil2.e(source, "Kerberos")) {
                        if(!ExpressionUtil.qV(owner.connectionId)) {
                            LogWriter.Find(owner.logFile).LogFormatted(ToLogVerbosity(level), "[Connection: {0}]\t{1}", new string[] { owner.connectionId, message });
                        }else {
                            LogWriter.Find(owner.logFile).Log(ToLogVerbosity(level), message);
                        }
                    }
                }
            }

            /// <summary>
            /// Pairs a pooled connection with its last-use time. Touch runs on creation and on each
            /// reuse, and IsExpired is true once more than twenty minutes have passed since then;
            /// exactly twenty does not expire.
            /// </summary>
            internal sealed class CacheEntry {
                public NativeConnection Connection;
                private System.DateTime lastUsed;
                private long expiryMinutes = 20L;

                public CacheEntry(NativeConnection conn) {
                    Connection = conn;
                    Touch();
                }

                public bool IsExpired() {
                    System.TimeSpan idle = System.DateTime.Now - lastUsed;
                    bool expired;
                    if(idle.TotalMinutes > this.expiryMinutes) {
                        expired = true;
                    }else {
                        expired = false;
                    }

                    return expired;
                }

                public void Touch() {
                    lastUsed = System.DateTime.Now;
                }
            }

            /// <summary>
            /// Keys have the form name + ":" or name + ":" + iterator key. Every read and write
            /// happens under a lock on this object, except the ContainsKey pre-check in
            /// CloseConnection.
            /// </summary>
            private static RenameMap<string, CacheEntry> connectionPool = new RenameMap<string, CacheEntry>();
            private string url;
            private NativeConnection connection = null;
            private ConnectionEventForwarder eventForwarder = null;
            private ConnectionBase listener = null;
            private string poolKey = null;
            private CacheEntry cacheEntry = null;
            private string charset = "utf-8";
            private string postData = null;
            private byte[] postBytes = null;
            /// <summary>
            /// "URL" matches neither "querystring" nor "multipartformdata", so by default a POST
            /// takes the plain branch and gets the urlencoded body.
            /// </summary>
            private string postDataMode = "URL";
            private string responseText = null;
            private byte[] responseBytes = null;
            private bool redactRequestBody = false;
            private byte[] uploadBytes = new byte[0];
            private string boundary = null;
            private byte[] boundaryBytes = null;
            private OrderedMap requestHeaders = new OrderedMap();
            private OrderedMap formParams = new OrderedMap();
            private string getOption = "";
            private string logFile = null;
            private int verbosity = 1;
            private ColumnList<string> sensitiveParams = null;
            private bool hideRequest = false;
            private bool hideResponse = false;
            private string connectionId = null;
            private string testFile = null;
            private string generateTestFile = null;
            private string generateTestFileParams = null;
            private string sslCert = null;
            private string requestOption1 = null;
            private string requestOption2 = null;
            private string requestOption3 = null;
            private string requestOption4 = null;
            private string acceptType = null;
            private string contentType = null;
            /// <summary>
            /// -1 means SendRequest does not pass a value to G, which leaves the G(1) from
            /// ApplyDefaults in place.
            /// </summary>
            private int redirectMode = -1;
            private bool usesPool = false;
            private bool closeOnError = false;
            private RenameMap<string, string> cookies = new RenameMap<string, string>();
            private System.IO.Stream uploadStream = null;
            /// <summary>
            /// Set only when a pooled connection is reused; ReconnectIfUrlChanged needs it to
            /// rebuild the full configuration for a new host.
            /// </summary>
            private IPropertyBag properties = null;
            private string statusDescription = "";
            private string httpVersion = "1.1";
            /// <summary>
            /// 0 until a status callback or the test file sets it; HandleError passes "500" to
            /// ExecuteRules in that case.
            /// </summary>
            private int statusCode = 0;
            private OrderedMap responseCookies = new OrderedMap();
            private OrderedMap responseHeaders = new OrderedMap();
            private byte[] serverCertificate = null;
            private string serverCertificateStatus = "";
            private string serverCertificateFingerprint = "";
            private ItemList2<string> errorMessagePaths = null;
            private ItemList2<string> errorCodePaths = null;
            private ItemList2<ExecutionError> retryRules = null;
            private string errorMessageEncoding = null;
            private bool retryEnabled = true;
            private string[] retryMessages = new string[0];
            private int[] retryStatusCodes = new int[0];
            /// <summary>
            /// Passed to Tp before every network send; ApplyDefaults also passes 0L to Tp during
            /// Configure.
            /// </summary>
            private long transferTimeout = 0L;
            /// <summary>
            /// When set, test-file lines are concatenated without CRLF, expected text is not
            /// trimmed, and CRLF is assumed as the file's line break.
            /// </summary>
            private bool testFileIsByteData = false;
        }
  }
