/*
 * Wraps a next data access object so that metadata calls, queries, transaction control and
 * connecting first run an OAuth token check and, after a ProviderException with initiate mode on,
 * mark the token expired and retry once. The token check runs CheckCallKind, then NeedsOAuth, then
 * RunOAuthFlow. The flow loads saved token settings from a static in-memory map or from a file
 * that may be AES-encrypted, and computes a token status from the stored expiry and request
 * timestamp. Under a process-wide lock, plus a lock file for file locations, it refreshes or
 * requests a token through query pipeline scripts and saves the settings back. Saved values sit in
 * connection properties under _persist_ names and are copied into the working OAuth properties at
 * the end of the flow. The file also holds a ColumnName comparer, token status constants, a
 * CRC-checking reader stream and a stream that forwards writes to a target after applying a
 * pending skip.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.Common;

using EvdeFen.Sql;

namespace Licensing {
    internal partial class OAuthAwareConnection: QueryDataAccessBase, INextPageWatcher {
      /// <summary>
      /// Pattern shared by the wrapped calls below: on a ProviderException with OAuth initiation
      /// enabled, "expiresin" is set to "1" so the next token check sees the token as expired and
      /// refreshes it, then the call is retried once, so a provider that keeps failing surfaces its
      /// error.
      /// </summary>
      public override bool GetAutoCommit() {
         CheckCallKind(CallKind.Metadata);
         try {
            // With no next access, auto-commit is reported as on.
            return nextAccess != null ? nextAccess.GetAutoCommit() : true;
         } catch (ProviderException e) {
            // GetInitiateMode returns 0 for an empty or OFF initiateoauth, and only then is the
            // error passed on without a retry. A ProviderException thrown by the retry inside this
            // catch is not caught again, so a second failure reaches the caller.
            if (GetInitiateMode() != 0) {
               // For an expiresin of 1, GetTokenStatus computes expire_milli 1000, so expire_milli
               // - expire_diff < 10000 holds at once. At 500 ms after the token timestamp the
               // status is ExpiringSoon (500 < 3000); at 5000 ms it is Expired.
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetAutoCommit() : true;
            }
            throw e;
         }
      }
      public override void SetAutoCommit(bool autoCommit) {
         CheckCallKind(CallKind.Metadata);
         try {
            // With no next access the setting is dropped without error.
            if (nextAccess != null) {
               nextAccess.SetAutoCommit(autoCommit);
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               if (nextAccess != null) {
                  nextAccess.SetAutoCommit(autoCommit);
               }
            } else {
               throw e;
            }
         }
      }
      public override void BeginTransaction() {
         CheckCallKind(CallKind.Metadata);
         try {
            if (nextAccess != null) {
               nextAccess.BeginTransaction();
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               if (nextAccess != null) {
                  nextAccess.BeginTransaction();
               }
            } else {
               throw e;
            }
         }
      }
      public override void CommitTransaction() {
         CheckCallKind(CallKind.Metadata);
         try {
            if (nextAccess != null) {
               nextAccess.CommitTransaction();
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               if (nextAccess != null) {
                  nextAccess.CommitTransaction();
               }
            } else {
               throw e;
            }
         }
      }
      public override void RollbackTransaction() {
         CheckCallKind(CallKind.Metadata);
         try {
            if (nextAccess != null) {
               nextAccess.RollbackTransaction();
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               if (nextAccess != null) {
                  nextAccess.RollbackTransaction();
               }
            } else {
               throw e;
            }
         }
      }
      public override int GetIsolationLevel() {
         CheckCallKind(CallKind.Metadata);
         try {
            // -1 is returned when there is no next access.
            return nextAccess != null ? nextAccess.GetIsolationLevel() : -1;
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetIsolationLevel() : -1;
            }
            throw e;
         }
      }
      public override void SetIsolationLevel(int level) {
         CheckCallKind(CallKind.Metadata);
         try {
            if (nextAccess != null) {
               nextAccess.SetIsolationLevel(level);
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               if (nextAccess != null) {
                  nextAccess.SetIsolationLevel(level);
               }
            } else {
               throw e;
            }
         }
      }
      /// <summary>
      /// Reset has an empty body and makes no token check.
      /// </summary>
      public override void Reset() {
      }
      public override String[] GetCatalogs() {
         // Unlike the other metadata calls, this makes no CheckCallKind call and has no retry.
         // RunOAuthFlow runs here only when GetCatalogs is called while a NeedsOAuth check has its
         // flag set.
         if (inOAuthCheck) {
            RunOAuthFlow();
         }
         return nextAccess != null ? nextAccess.GetCatalogs() : new String[0];
      }
      public override SchemaInfo[] GetSchemas(string catalog) {
         // Same as GetCatalogs: the flow runs only inside a NeedsOAuth check, there is no retry,
         // and an empty array is returned without a next access.
         if (inOAuthCheck) {
            RunOAuthFlow();
         }
         return nextAccess != null ? nextAccess.GetSchemas(catalog) : new SchemaInfo[0];
      }
      /// <summary>
      /// GetTables, GetViews, GetColumns, GetIndexes, GetProcedures and GetProcedureParameters
      /// follow the wrapped pattern and return an empty array, not null, when there is no next
      /// access.
      /// </summary>
      public override TableInfo[] GetTables(string catalog, string schema, string table) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetTables(catalog, schema, table) : new TableInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetTables(catalog, schema, table) : new TableInfo[0];
            }
            throw e;
         }
      }
      public override TableInfo[] GetViews(string catalog, string schema, string table) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetViews(catalog, schema, table) : new TableInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetViews(catalog, schema, table) : new TableInfo[0];
            }
            throw e;
         }
      }
      public override ColumnInfo[] GetColumns(string catalog, string schema, string table) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetColumns(catalog, schema, table) : new ColumnInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetColumns(catalog, schema, table) : new ColumnInfo[0];
            }
            throw e;
         }
      }
      public override IndexInfo[] GetIndexes(string catalog, string schema, string table) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetIndexes(catalog, schema, table) : new IndexInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetIndexes(catalog, schema, table) : new IndexInfo[0];
            }
            throw e;
         }
      }
      public override SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetProcedures(catalog, schema, procedure) : new SpInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetProcedures(catalog, schema, procedure) : new SpInfo[0];
            }
            throw e;
         }
      }
      public override SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
         CheckCallKind(CallKind.Metadata);
         try {
            return nextAccess != null ? nextAccess.GetProcedureParameters(catalog, schema, procedure) : new SpParameterInfo[0];
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Metadata);
               return nextAccess != null ? nextAccess.GetProcedureParameters(catalog, schema, procedure) : new SpParameterInfo[0];
            }
            throw e;
         }
      }
      public override IResultSet ExecuteQuery(SQLQuery stmt, QueryParameterCollection parameters, int cmdType) {
         // Queries pass CallKind.Query instead of Metadata; CheckCallKind treats both alike, since
         // only NoAuth skips the token check.
         CheckCallKind(CallKind.Query);
         try {
            if (nextAccess != null) {
               IResultSet resultSet = nextAccess.ExecuteQuery(stmt, parameters, cmdType);
               // Each returned result set gets this object as a next-page watcher; its OnPageEnd
               // hook has an empty body.
               resultSet.AddNextPageWatcher(this);
               return resultSet;
            }
            // Null, not an empty result set, is returned when there is no next access.
            return null;
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Query);
               if (nextAccess != null) {
                  IResultSet resultSet = nextAccess.ExecuteQuery(stmt, parameters, cmdType);
                  resultSet.AddNextPageWatcher(this);
                  return resultSet;
               }
               return null;
            }
            throw e;
         }
      }
      public override void TestConnection() {
         // Testing the connection uses the Query kind, so it runs the token check and gets the
         // single retry like a query.
         CheckCallKind(CallKind.Query);
         try {
            if (nextAccess != null) {
               nextAccess.TestConnection();
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               CheckCallKind(CallKind.Query);
               if (nextAccess != null) {
                  nextAccess.TestConnection();
               }
            } else {
               throw e;
            }
         }
      }
      public override void Connect() {
         // GetSchemaResolver runs the OAuth flow when needed and then calls nextAccess.Connect
         // itself; the call below connects the next access again.
         GetSchemaResolver();
         try {
            if (nextAccess != null) {
               nextAccess.Connect();
            }
         } catch (ProviderException e) {
            if (GetInitiateMode() != 0) {
               connection.SetProperty("expiresin", "1");
               // Connect's retry repeats GetSchemaResolver rather than CheckCallKind, so the token
               // check and its inner Connect run again before the second attempt.
               GetSchemaResolver();
               if (nextAccess != null) {
                  nextAccess.Connect();
               }
            } else {
               throw e;
            }
         }
      }
      public override void Disconnect() {
         // Disconnect makes no token check and has no retry.
         if (nextAccess != null) {
            nextAccess.Disconnect();
         }
      }
      public void GetSchemaResolver() {
         if (NeedsOAuth()) {
            RunOAuthFlow();
         }
         if (nextAccess != null) {
            nextAccess.Connect();
         }
      }
      /// <summary>
      /// Empty body; implementing this interface member is what allows ExecuteQuery to register
      /// this object on each result set.
      /// </summary>
      public void OnPageEnd(PageInfo pageInfo) {
      }
      public void CheckCallKind(CallKind authType) {
         // Any kind other than NoAuth runs the flow whenever NeedsOAuth says so.
         if (authType != CallKind.NoAuth && NeedsOAuth()) {
            RunOAuthFlow();
         }
      }
      private bool NeedsOAuth() {
         // inOAuthCheck is a re-entrancy guard: while it is set, nested calls answer false so one
         // check cannot start another. The finally block clears it on every exit, including
         // exceptions.
         if (inOAuthCheck) {
            return false;
         }
         try {
            inOAuthCheck = true;
            String oauthType = SqlDialectRegistry.ConfigurationStore.GetConfigAsString(DbOptions.UseOAuth);
            // The UseOAuth option gates everything: only '*' or 'Always', compared
            // case-sensitively, go on.
            if (!"*".Equals(oauthType) && !"Always".Equals(oauthType)) {
               return false;
            }
            int currentMode = GetInitiateMode();
            bool needWeb = false;
            // Any non-zero initiate mode means the flow is wanted: 1 for GETANDREFRESH or
            // true-like values, 2 for REFRESH.
            if (currentMode == 0) {
               needWeb = false;
            } else {
               needWeb = true;
            }
            // With '*', the flow is wanted only if the query pipeline finds
            // GetOAuthAccessToken.rsb; 'Always' skips that lookup. Example: UseOAuth '*',
            // initiateoauth REFRESH and no such script give false.
            if (needWeb && !"Always".Equals(oauthType)) {
               RemoteProcedure script = base.GetQueryPipeline().FindScript("GetOAuthAccessToken.rsb");
               if (script == null) {
                  needWeb = false;
               }
            }
            return needWeb;
         } finally {
            inOAuthCheck = false;
         }
      }
      private void LoadSettings() {
         // settingsLocation is the field SaveSettings later writes to, so LoadSettings has to run
         // before any save. It comes from OAuthSettingsLocation and may be empty.
         settingsLocation = GetSettingsLocation();
         if (IsMemoryLocation(settingsLocation)) {
            String lines = memorySettings.Get(settingsLocation);
            if (!ExpressionUtil.IsNullOrEmpty(lines)) {
               RenameMap<String, String> ht = ParseSettingsText(lines);
               KeyEnumerator xKeys = ht.Keys();
               while (xKeys.HasNext()) {
                  String key = (String) xKeys.Next();
                  connection.SetProperty(key, ht.Get(key));
               }
            }
            return;
         }
         // The resolved path is stored back into settingsLocation, so SaveSettings writes to the
         // same resolved path.
         settingsLocation = ExpressionUtil.ResolvePath(settingsLocation);
         if (settingsLocation.Length > 0) {
            String fn = settingsLocation;
            FileInfoProvider file = new FileInfoProvider(fn);
            Cipher2 decryptor = null;
            // A missing file leaves the connection properties unchanged.
            if (file.Exists()) {
               System.IO.TextReader reader = null;
               try {
                  reader = new System.IO.StreamReader(fn);
                  String line = reader.ReadLine();
                  if (!ExpressionUtil.IsNullOrEmpty(line)) {
                     // The first line picks the cipher by prefix. CreateCipher returns null when
                     // OAuthEncryptKey is empty, and that case falls to the 'encrypted:' check
                     // below and an error.
                     if (line.StartsWith("encrypted:AES256:")) {
                        decryptor = CreateCipher("AES256");
                     } else {
                        if (line.StartsWith("encrypted:AES256PK:")) {
                           decryptor = CreateCipher("AES256PK");
                        }
                     }
                     if (decryptor != null) {
                        // The encrypted content is every line of the file joined without line
                        // breaks. The file reader is then closed early, because the rest is read
                        // from the decrypted string.
                        CharBuffer encrypted = new CharBuffer();
                        do {
                           encrypted.Append(line);
                        } while (!((line = reader.ReadLine()) == null));
                        try {
                           reader.Close();
                           reader = null;
                        } catch (Exception e) {
                        }
                        // Example: 'encrypted:ID:DATA' becomes 'ID:DATA'. When 'ID' equals the
                        // cipher's key id, ignoring case, only 'DATA' is decrypted; otherwise the
                        // whole remainder goes to Decrypt.
                        String decrypt = encrypted.ToString().Substring("encrypted:".Length);
                        int delimindex = decrypt.IndexOf(":");
                        if (delimindex > -1) {
                           String skey = StringUtil2.Substring(decrypt, 0, delimindex);
                           if (StringUtil2.EqualsIgnoreCase(skey, decryptor.GetKeyId())) {
                              decrypt = StringUtil2.SubstringFrom(decrypt, delimindex + 1);
                           }
                        }
                        String decrypted = decryptor.Decrypt(decrypt);
                        // IsSafeToPersist serves as the decryption check: output with non-ASCII
                        // characters and no '_persist_' marker is rejected. This exception is
                        // caught by the catch below, so it reaches the caller only when
                        // throwSettingsErrors is set, re-wrapped with the read-error message.
                        if (!IsSafeToPersist(decrypted)) {
                           throw Localizer.CreateException("OauthException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.");
                        }
                        // Parsing continues from the first decrypted line, in the same loop that
                        // plain files use.
                        reader = new System.IO.StringReader(decrypted);
                        line = reader.ReadLine();
                     } else {
                        // An 'encrypted:' header with no cipher built for it, because the
                        // algorithm is unknown or OAuthEncryptKey is empty, is an error instead of
                        // being read as key=value lines.
                        if (ExpressionUtil.StartsWith(line, "encrypted:", true)) {
                           throw Localizer.CreateException("OauthException", "Can't decrypt the OAuthSettings file correctly, please specify the valid encryption key.");
                        }
                     }
                  }
                  // For plain files the first line read above is still in line and is parsed here
                  // too. Each line is trimmed and split at its first '=', so 'a=b=c' sets key 'a'
                  // to 'b=c'; lines without '=' are skipped.
                  while (line != null) {
                     String rawLine = line.Trim();
                     int idx = rawLine.IndexOf("=");
                     if (idx != -1) {
                        String key = StringUtil2.Substring(rawLine, 0, idx);
                        String val = StringUtil2.SubstringFrom(rawLine, idx + 1);
                        connection.SetProperty(key, val);
                     }
                     line = reader.ReadLine();
                  }
               } catch (Exception ex) {
                  // Any failure, including the two OauthExceptions above, is swallowed unless
                  // throwSettingsErrors is set. Properties set before the failure stay set.
                  if (throwSettingsErrors) {
                     throw Localizer.CreateException("OauthException", "An error was encountered when reading the OAuthSettings: [{0}]", ExpressionUtil.GetMessage(ex));
                  }
               } finally {
                  // The cipher is cleared and the reader closed on success and on failure alike.
                  if (decryptor != null) {
                     decryptor.Clear();
                  }
                  if (reader != null) {
                     try {
                        reader.Close();
                     } catch (Exception e) {
                     }
                  }
               }
            }
         }
      }
      private void SaveSettings() {
         // settingsLocation is set only by LoadSettings, so with no location configured nothing is
         // saved.
         if (ExpressionUtil.IsNullOrEmpty(settingsLocation)) {
            return;
         }
         if (IsMemoryLocation(settingsLocation)) {
            memorySettings.Put(settingsLocation, SerializeSettings());
            return;
         }
         FileInfoProvider file = new FileInfoProvider(settingsLocation);
         String fp = file.GetParent();
         FileInfoProvider folder = new FileInfoProvider(fp);
         // The parent folder is created when needed, and any existing file is deleted before
         // writing.
         if (!folder.Exists()) {
            folder.CreateDirectories();
         }
         if (file.Exists()) {
            file.Delete();
         }
         // With OAuthEncryptKey set, the file holds one line: 'encrypted:', then the key id, ':'
         // and the ciphertext, which is the form LoadSettings strips back off. Without a key the
         // text is written plain.
         Cipher2 encr = CreateCipher("AES256PK");
         try {
            String text = SerializeSettings();
            if (encr != null) {
               text = "encrypted:" + encr.GetKeyId() + ":" + encr.Encrypt(text);
            }
            // With no cipher, empty serialized settings write nothing, so the delete above leaves
            // no file behind.
            if (text.Length > 0) {
               ExpressionUtil.WriteFile(text, settingsLocation);
            }
         } catch (Exception ex) {
            // Write errors, like read errors, reach the caller only when throwSettingsErrors is
            // set.
            if (throwSettingsErrors) {
               throw Localizer.CreateException("OauthException", "An error was encountered when writing the OAuthSettings to disk: [{0}]", ExpressionUtil.GetMessage(ex));
            }
         } finally {
            if (encr != null) {
               encr.Clear();
            }
         }
      }
      public static RenameMap<String, String> ParseSettingsText(String text) {
         String newLine = System.Environment.NewLine;
         RenameMap<String, String> ret = new RenameMap<String, String>();
         int newLineIndex = 0;
         // The text is split on Environment.NewLine, and only text followed by a newline is
         // parsed. On a '\n' platform, 'a=1\nb=2' yields only a. SerializeSettings ends every
         // entry with a newline, so its output parses whole.
         for (int oldLineIndex = newLineIndex; (newLineIndex = text.IndexOf(newLine, oldLineIndex)) != -1; oldLineIndex = newLineIndex + newLine.Length) {
            String line = StringUtil2.Substring(text, oldLineIndex, newLineIndex).Trim();
            // As in LoadSettings, the split is at the first '=' and lines without one are skipped;
            // a repeated key keeps whatever Put does with the later value.
            int delimIndex = line.IndexOf("=");
            if (delimIndex != -1) {
               String key = StringUtil2.Substring(line, 0, delimIndex);
               String val = StringUtil2.SubstringFrom(line, delimIndex + 1);
               ret.Put(key, val);
            }
         }
         return ret;
      }
      public static bool IsSafeToPersist(String value) {
         // Null or empty text passes.
         if (ExpressionUtil.IsNullOrEmpty(value)) {
            return true;
         }
         bool detect = false;
         // Pure ASCII text passes. Text with any character at or above 0x80 passes only if it
         // contains '_persist_'. Example: 'x=é' fails, while '_persist_x=é' passes.
         for (int i = 0; i < value.Length; i++) {
            if (value[i] >= 0x80) {
               detect = true;
               break;
            }
         }
         return detect ? value.IndexOf("_persist_") > -1 : true;
      }
      /// <summary>
      /// A key is written when its own property is non-empty, with the value of the mapped key, or
      /// its own value when the mapped one is empty.
      /// </summary>
      private String SerializeSettings() {
         // One entry is written per KeyMapper key that passes the test, each ending with
         // Environment.NewLine, the separator ParseSettingsText splits on.
         CharBuffer s = new CharBuffer();
         String line = System.Environment.NewLine;
         KeyEnumerator tV = KeyMapper.Keys();
         while (tV.HasNext()) {
            String key = (String) tV.Next();
            String mappedKey = KeyMapper.Map(key);
            if (!ExpressionUtil.IsNullOrEmpty(this.GetProperty(key))) {
               String value = this.GetProperty(mappedKey);
               if (ExpressionUtil.IsNullOrEmpty(value)) {
                  value = this.GetProperty(key);
               }
               s.Append(key).Append("=").Append(value).Append(line);
            }
         }
         return s.ToString();
      }
      public void RunOAuthFlow() {
         // Without EnforceOAuth, any non-blank credential named in the XAuthProperties option
         // skips OAuth altogether. With EnforceOAuth, user and password are blanked before the
         // flow.
         if (!ExpressionUtil.ParseBool(this.GetProperty("EnforceOAuth"), false) && HasXAuthCredentials()) {
            return;
         }
         if (ExpressionUtil.ParseBool(this.GetProperty("EnforceOAuth"), false)) {
            connection.SetConnectionProperty("user", "");
            connection.SetConnectionProperty("password", "");
         }
         // oauthLock is static, so only one instance in the process runs the load, check and renew
         // sequence at a time. The lock file below extends this to anything else using the same
         // settings file.
         lock (oauthLock) {
            // Settings are loaded before the mode check, so saved values are copied onto the
            // connection even when initiateoauth is OFF.
            LoadSettings();
            if (this.GetInitiateMode() == 0) {
               return;
            }
            String oauthclientid = this.GetProperty("oauthclientid");
            String oauthclientsecret = this.GetProperty("oauthclientsecret");
            bool hasJWT = !ExpressionUtil.IsNullOrEmpty(this.GetProperty("oauthjwtcert"));
            bool hasPassword = this.GetProperty("oauthgranttype") != null && this.GetProperty("oauthgranttype").Equals("PASSWORD");
            bool embeddedToken = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.HasEmbeddedOAuthToken);
            // At least one credential source is required: both client id and secret, the
            // embedded-token option, or a JWT certificate. Example: id set, secret empty, no JWT
            // and no embedded token returns if XAuthProperties is configured and throws an
            // OauthException otherwise.
            if (!((oauthclientid.Length > 0 && oauthclientsecret.Length > 0) || embeddedToken || hasJWT)) {
               if (this.HasXAuthProperties()) {
                  return;
               }
               throw Localizer.CreateException("OauthException", "'OAuthClientId' and 'OAuthClientSecret' are needed to initiate OAuth.");
            }
            TokenStatus action = this.GetTokenStatus();
            if (action != TokenStatus.Valid) {
               // A lock file coordinates renewal only for a non-empty, non-memory location.
               if (!(IsMemoryLocation(settingsLocation) || !(settingsLocation.Length > 0))) {
                  String lockFile = ExpressionUtil.TryLockFile(null, settingsLocation);
                  try {
                     // The wait limit is the connection timeout in milliseconds, but never less
                     // than the lease time, which defaults to 2000 ms and is floored there.
                     // Example: timeout 0 and lease 500 give lease 2000 and limit 2000; timeout 30
                     // gives limit 30000.
                     long now = ArrayCopier.CurrentTimeMillis();
                     long timeout_mill = connection.GetTimeout() * 1000;
                     int leasetimeout = ExpressionUtil.ParseInt(this.GetProperty("OAuthTokenLeaseTime"), 2000);
                     if (leasetimeout < 2000) {
                        leasetimeout = 2000;
                     }
                     if (timeout_mill < leasetimeout) {
                        timeout_mill = leasetimeout;
                     }
                     // A lock file older than the limit is treated as left behind and is deleted
                     // before waiting.
                     if (ExpressionUtil.GetFileTime(settingsLocation + ".lock") < now - timeout_mill) {
                        ExpressionUtil.DeleteFile(settingsLocation + ".lock");
                     }
                     // TryLockFile returns an empty string while another holder has the lock, and
                     // the loop polls every 50 ms. Past the deadline, a lock file touched after
                     // the wait began restarts the deadline; otherwise it is deleted so the next
                     // attempt can succeed.
                     while (lockFile.Equals("")) {
                        ExpressionUtil.Wait(waitLock, 50, true);
                        if (ArrayCopier.CurrentTimeMillis() > now + timeout_mill) {
                           if (ExpressionUtil.GetFileTime(settingsLocation + ".lock") > now) {
                              now = ArrayCopier.CurrentTimeMillis();
                           } else {
                              ExpressionUtil.DeleteFile(settingsLocation + ".lock");
                           }
                        }
                        lockFile = ExpressionUtil.TryLockFile(null, settingsLocation);
                     }
                     // Settings and status are read again under the lock, so a token another
                     // holder just saved is seen as Valid and no request is made.
                     LoadSettings();
                     action = this.GetTokenStatus();
                     // For ExpiringSoon or Unknown, the holder waits out the whole lease, which is
                     // at least 2000 ms here, before deciding on a renewal.
                     if ((action == TokenStatus.ExpiringSoon || action == TokenStatus.Unknown) && leasetimeout > 0) {
                        now = ArrayCopier.CurrentTimeMillis();
                        while (ArrayCopier.CurrentTimeMillis() - now < leasetimeout) {
                           ExpressionUtil.Wait(waitLock, 50, true);
                        }
                     }
                     if (action != TokenStatus.Valid) {
                        this.ApplyTokenStatus(action, hasJWT, hasPassword);
                     }
                  } finally {
                     // The lock file is deleted on every exit, including a failed request.
                     ExpressionUtil.DeleteFile(lockFile);
                  }
               } else {
                  // Memory or unset locations skip the lock file and renew at once.
                  this.ApplyTokenStatus(action, hasJWT, hasPassword);
               }
            }
            // Persisted values from the settings or the token response are copied to the working
            // properties; empty ones leave the current values in place.
            String token = this.GetProperty("_persist_oauthaccesstoken");
            if (token.Length > 0) {
               connection.SetProperty("oauthaccesstoken", token);
            }
            String secret = this.GetProperty("_persist_oauthaccesstokensecret");
            if (secret.Length > 0) {
               connection.SetProperty("oauthaccesstokensecret", secret);
            }
            String server = this.GetProperty("_persist_oauthserverurl");
            if (server.Length > 0) {
               connection.SetProperty("oauthserverurl", server);
            }
            String companyId = this.GetProperty("_persist_companyid");
            if (companyId.Length > 0) {
               connection.SetProperty("companyid", companyId);
            }
            String instanceUrl = this.GetProperty("_persist_instanceurl");
            if (instanceUrl.Length > 0) {
               connection.SetProperty("instanceurl", instanceUrl);
            }
         }
      }
      private void ApplyTokenStatus(TokenStatus status, bool hasJWT, bool hasPassword) {
         // Actions are tried in order. Missing or Unknown with a refresh token refreshes. Missing
         // in mode 1, or mode 2 with an OAuthVerifier, requests a new token. Expired or
         // ExpiringSoon requests a new token for JWT or password grant, otherwise refreshes if a
         // refresh token exists, otherwise requests a new one in mode 1. Example: mode 2, Expired,
         // no refresh token and no verifier request nothing.
         int currentmode = this.GetInitiateMode();
         // GetRefreshToken also copies a persisted refresh token into the working property.
         String token = this.GetRefreshToken();
         if ((status == TokenStatus.Missing || status == TokenStatus.Unknown) && token.Length > 0) {
            this.RefreshToken(currentmode);
         } else if ((status == TokenStatus.Missing && currentmode == 1) || (currentmode == 2 && !ExpressionUtil.IsNullOrEmpty(this.GetProperty("OAuthVerifier")))) {
            this.RequestNewToken(hasJWT || hasPassword);
         } else if (status == TokenStatus.Expired || status == TokenStatus.ExpiringSoon) {
            if (hasJWT || hasPassword) {
               this.RequestNewToken(true);
            } else if (token.Length > 0) {
               this.RefreshToken(currentmode);
            } else if (currentmode == 1) {
               this.RequestNewToken(false);
            }
         }
         // Settings are saved after every decision, even when nothing was requested.
         SaveSettings();
      }
      private void RefreshToken(int currentmode) {
         // A failed refresh falls back to a new token only in mode 1, after logging the error. In
         // other modes the error is dropped and the old token values remain.
         try {
            this.RequestRefresh();
         } catch (Exception e) {
            if (currentmode == 1) {
               connection.Log(e, 1);
               connection.Log("Failed refreshing access token, attempting to get a new token.", 1);
               this.RequestNewToken(false);
            }
         }
      }
      private String GetSettingsLocation() {
         String location = this.GetProperty("OAuthSettingsLocation");
         return location;
      }
      private String GetAccessToken() {
         // The working value wins. Unlike GetExpiresIn and GetRefreshToken, the persisted fallback
         // is not copied back.
         String val = this.GetProperty("oauthaccesstoken");
         if (val.Length == 0) {
            val = this.GetProperty("_persist_oauthaccesstoken");
         }
         return val;
      }
      private String GetExpiresIn() {
         // The persisted expiry is copied into 'expiresin' when that property is empty, so the
         // property the wrapped calls overwrite with '1' is this working one.
         String val = this.GetProperty("expiresin");
         if (val.Length == 0) {
            val = this.GetProperty("_persist_oauthexpiresin");
            connection.SetProperty("expiresin", val);
         }
         return val;
      }
      private String GetRefreshToken() {
         String val = this.GetProperty("oauthrefreshtoken");
         if (val.Length == 0) {
            val = this.GetProperty("_persist_oauthrefreshtoken");
            connection.SetProperty("oauthrefreshtoken", val);
         }
         return val;
      }
      private int GetInitiateMode() {
         // Matching ignores case: empty or OFF gives 0, GETANDREFRESH 1, REFRESH 2, any other
         // value MetadataReader.IsTrue accepts 1, and anything else 0.
         String action = this.GetProperty("initiateoauth");
         if (ExpressionUtil.IsNullOrEmpty(action) || StringUtil2.EqualsIgnoreCase(action, "OFF")) {
            return 0;
         }
         if (StringUtil2.EqualsIgnoreCase(action, "GETANDREFRESH")) {
            return 1;
         }
         if (StringUtil2.EqualsIgnoreCase(action, "REFRESH")) {
            return 2;
         }
         if (MetadataReader.IsTrue(action)) {
            return 1;
         }
         return 0;
      }
      private String GetVerifier() {
         String runTimeData = this.GetProperty("oauthverifier");
         return runTimeData;
      }
      private String GetProperty(String key) {
         // Null properties read as empty strings, so callers test Length without null checks.
         String val = connection.GetConnectionProperty(key);
         return val == null ? "" : val;
      }
      private bool HasXAuthProperties() {
         // Only whether the XAuthProperties option is set matters here, not the values of the
         // properties it names.
         String tableName = SqlDialectRegistry.ConfigurationStore.GetConfigAsString(DbOptions.XAuthProperties);
         if (ExpressionUtil.IsNullOrEmpty(tableName)) {
            return false;
         }
         return true;
      }
      private bool HasXAuthCredentials() {
         // The option is a comma-separated list of property names, and one value that is non-blank
         // after Trim is enough.
         String credenProp = SqlDialectRegistry.ConfigurationStore.GetConfigAsString(DbOptions.XAuthProperties);
         if (!ExpressionUtil.IsNullOrEmpty(credenProp)) {
            String[] propNames = ExpressionUtil.Split(credenProp, true, ',');
            foreach (String propName in propNames) {
               if (this.GetProperty(propName).Trim().Length > 0) {
                  return true;
               }
            }
         }
         return false;
      }
      private void RequestNewToken(bool hasJWT) {
         // Callers pass hasJWT || hasPassword in the parameter. CheckPromptMode defaults to true
         // and PromptMode to 'prompt'; with 'noprompt', in any case, and neither JWT nor password
         // grant, a request that needs a prompt is refused.
         bool authModeCheck = connection.GetBoolProperty("CheckPromptMode", true);
         String promptMode = ExpressionUtil.DefaultIfEmpty(connection.GetConnectionProperty("PromptMode"), "prompt");
         if (authModeCheck && StringUtil2.EqualsIgnoreCase(promptMode, "noprompt") && !hasJWT) {
            throw Localizer.CreateException("ConnectionException", "The driver requires a user prompt for OAuth authentication which is not allowed by this application. Please use the DSN manager to authenticate before using the driver in this application.");
         }
         this.RequestToken(1);
      }
      private void RequestRefresh() {
         this.RequestToken(0);
      }
      private void RequestToken(int requestType) {
         OrderedMap requestValues = new OrderedMap();
         ColumnList<IPropertyBag> response = null;
         // The timestamp is written before the request, so GetTokenStatus measures token age in
         // milliseconds from request time.
         connection.SetConnectionProperty("_persist_token_timestamp", "" + ArrayCopier.CurrentTimeMillis());
         switch (requestType) {
            case 1: {
               // Type 1 asks GetOAuthAccessToken.rsb for a new token: WEB mode with the verifier
               // when one is set, otherwise APP.
               if (!ExpressionUtil.IsNullOrEmpty(this.GetVerifier())) {
                  requestValues.Put("authmode", "WEB");
                  requestValues.Put("Verifier", this.GetVerifier());
               } else {
                  requestValues.Put("authmode", "APP");
               }
               response = RunQueryPipeline(null, null, 0, "GetOAuthAccessToken.rsb", requestValues, 0, CallKind.Query);
               break;
            }
            case 0: {
               // Type 0 sends the current refresh token to RefreshOAuthAccessToken.rsb.
               requestValues.Put("oauthrefreshtoken", this.GetRefreshToken());
               response = RunQueryPipeline(null, null, 0, "RefreshOAuthAccessToken.rsb", requestValues, 0, CallKind.Query);
               break;
            }
         }
         // Only the first response row is stored; an empty response leaves all properties as they
         // were.
         if (response.Count() > 0) {
            this.StoreTokenResponse(response.Get(0));
         }
      }
      private void StoreTokenResponse(IPropertyBag row) {
         // For each KeyMapper key, the mapped column is read from the row and set under both the
         // key and the mapped name. Empty columns leave earlier values in place.
         KeyEnumerator keys = KeyMapper.Keys();
         while (keys.HasNext()) {
            String key = (String) keys.Next();
            String mappedKey = KeyMapper.Map(key);
            String val = row.GetString(mappedKey);
            if (!ExpressionUtil.IsNullOrEmpty(val)) {
               connection.SetProperty(key, val);
               connection.SetProperty(mappedKey, val);
            }
         }
      }
      private TokenStatus GetTokenStatus() {
         // No access token gives Missing. No expiry or no timestamp gives Unknown. An expiry of -1
         // gives Valid without any age check.
         if (this.GetAccessToken().Length == 0) {
            return TokenStatus.Missing;
         }
         String expiresIn = this.GetExpiresIn();
         String token_ts = this.GetProperty("_persist_token_timestamp");
         if (expiresIn.Length <= 0 || token_ts.Length <= 0) {
            return TokenStatus.Unknown;
         }
         long expire_sec = long.Parse(expiresIn);
         if (expire_sec == -1) {
            return TokenStatus.Valid;
         }
         long token_request_ts = long.Parse(token_ts);
         long now_ts = ArrayCopier.CurrentTimeMillis();
         long expire_diff = now_ts - token_request_ts;
         long expire_milli = expire_sec * 1000;
         // The token stops being Valid once 90% of its lifetime has passed or less than 10 s
         // remain. Up to 2 s past nominal expiry it is ExpiringSoon, and later Expired. Example:
         // expiresin 3600 and age 3,300,000 ms: 3,300,000 > 3,240,000 and < 3,602,000 give
         // ExpiringSoon; age 3,700,000 gives Expired; age 1,000,000 gives Valid.
         if (expire_diff > expire_milli * 0.9 || expire_milli - expire_diff < 10000) {
            if (expire_diff < expire_milli + 2000) {
               return TokenStatus.ExpiringSoon;
            } else {
               return TokenStatus.Expired;
            }
         }
         return TokenStatus.Valid;
      }
      private bool IsMemoryLocation(String param) {
         bool ret = !ExpressionUtil.IsNullOrEmpty(param) && param.ToLower().StartsWith("memory://");
         return ret;
      }
      private Cipher2 CreateCipher(String algo) {
         // Without OAuthEncryptKey no cipher is made: settings are written as plain text, and an
         // encrypted file fails to load.
         String okey = this.GetProperty("OAuthEncryptKey");
         if (!ExpressionUtil.IsNullOrEmpty(okey)) {
            return Cipher2.Create(algo, okey);
         }
         return null;
      }
      /// <summary>
      /// The wait and flow locks and the memory settings store are static, shared by every instance
      /// in the process.
      /// </summary>
      static OAuthAwareConnection() {
            waitLock = new object();
            memorySettings = new RenameMap<String, String>();
            oauthLock = new object();
      }
    }
    /// <summary>
    /// Orders property bags by their ColumnName string using string.CompareTo, which is
    /// culture-sensitive. A null bag on either side compares equal, and a LogException from
    /// GetString ends the comparison with the result so far.
    /// </summary>
    internal class ColumnNameComparer : ListBase<IPropertyBag> {
      public override int Compare(IPropertyBag lhs, IPropertyBag rhs) {
         if (lhs != null && rhs != null) {
            string[] keys = new string[]{ "ColumnName"};
            int ret = 0;
            try {
               for (int i = 0; i < keys.Length; i++) {
                  String left = lhs.GetString(keys[i]);
                  String right = rhs.GetString(keys[i]);
                  ret = left.CompareTo(right);
                  if (ret != 0) {
                     break;
                  }
               }
            } catch (LogException) {
            }
            return ret;
         }
         return 0;
      }
      /// <summary>
      /// Returns an empty string when reading ColumnName throws LogException.
      /// </summary>
      protected internal override String GetColumnName(IPropertyBag dataItem) {
         try {
            return dataItem.GetString("ColumnName");
         } catch (LogException) {
         }
         return "";
      }
    }
    internal sealed partial class TokenStatusValues : ConstantsBase {
      /// <summary>
      /// Sets the status constants to None 0, Valid 1 and Expired 2.
      /// </summary>
      static TokenStatusValues() {
                None = 0;
                Valid = 1;
                Expired = 2;
      }
    }
    /// <summary>
    /// Checks a CRC-32 carried in an 8-byte trailer against the running checksum.
    /// </summary>
    internal sealed class ChecksumReader : BaseStream {
        internal const int TrailerLength = 8;
        protected internal override void VerifyChecksum() {
            byte[] trailer = this.ReadBytes(TrailerLength);
            // Only the first four trailer bytes are compared. Masking with 4294967295 turns a
            // negative int into its unsigned value, for example -1 into 4294967295, so it can
            // match crc.GetValue().
            long expected = this.ReadInt32(trailer, 0, 4) & 4294967295L;
            if (expected != crc.GetValue()) {
                throw new ExceptionText(127, "The CRC-32 checksum is incorrect.");
            }
        }
        public override void FinishAndVerify() {
            // Repeated calls do nothing once finished is set.
            if (finished) {
                return;
            }
            // An expectedCrc of 0, or a missing crc, skips the check; otherwise the low 32 bits of
            // expectedCrc are compared.
            if (expectedCrc != 0) {
                if (crc != null) {
                    if ((expectedCrc & 0xFFFFFFFFL) != crc.GetValue()) {
                        throw new ExceptionText(127, "The CRC checksum is incorrect.");
                    }
                }
            }
            // The inner stream is finished only when this reader owns it.
            if (ownsInner) {
                inner.Finish();
            }
            finished = true;
        }
    }
    /// <summary>
    /// Passes each write straight through to target, except that WriteChunk first applies any
    /// pending skip.
    /// </summary>
    internal sealed class ForwardingStream : BaseStreamWrapper, IWriterSink {
      public void SetBuffering(bool bool2) {
         target.SetBuffering(bool2);
      }
      public void SetCompression(bool bool2) {
         target.SetCompression(bool2);
      }
      public override void FinishStreams() {
         // The wrapper's own streams finish before the target's.
         base.FinishStreams();
         target.FinishStreams();
      }
      public void WriteChunk(Chunk chunk) {
         // A pending skip is consumed once. The source skips the bytes, the checksum advances by
         // the same count, and the target seeks and marks its position. The counter then resets,
         // so later chunks write straight through.
         if (this.pendingSkip != 0) {
             this.source.Skip(this.pendingSkip);
             crc.Advance(this.pendingSkip);
             target.SeekTo(this.pendingSkip);
             target.MarkPosition();
             this.pendingSkip = 0;
         }
         target.WriteChunk(chunk);
      }
      public void WriteBytes(byte[] buffer, int offset, int count) {
         target.WriteBytes(buffer, offset, count);
      }
      public void WriteByte(int value) {
         target.WriteByte(value);
      }
      public void SkipBytes(int count) {
         target.SkipBytes(count);
      }
      public void Flush() {
         target.Flush();
      }
      public void CloseStream() {
         target.CloseStream();
      }
      public void WriteString(string value) {
         target.WriteString(value);
      }
      public void SeekTo(long long2) {
         target.SeekTo(long2);
      }
    }
}
