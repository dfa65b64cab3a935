/*
 * Loads per-database connection settings from an XML file. The file's folder is kept in a
 * local-machine registry value, and a fixed default folder is used when that value or its key is
 * absent. The constructor makes sure the folder exists and that the file carries an IsHosted flag.
 * It then reads the file's DBList rows through a DataSet whose schema it builds first, deciphers
 * the secret columns, fills in defaults for blank cells and turns each row into a DbListTable in
 * DbListArray. The folder and file name are read from the registry again on every access, so
 * moving the folder through the property setter changes where later reads and LastModifiedDateTime
 * look. DbListTable bundles the API settings into an ApiConnectClass and the SBR settings into an
 * SbrConfiguration, and adds run-time tracking properties that the file never sets.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;

namespace ClientServicesConfigLib
{
    /// <summary>
    /// Nothing is read until the constructor runs, and a missing config file leaves DbListArray
    /// empty without raising an error.
    /// </summary>
    public class ClientServicesConfigClass
    {
        /// <summary>
        /// Used whenever the registry key or value holding the folder is absent; it already ends
        /// with a backslash, so the file name can be appended directly.
        /// </summary>
        private const string ClientServicesLogFolderDefault = "C:\\Galnomex\\ConnectedClient\\";

        /// <summary>
        /// Appended to the folder by plain string concatenation, so the folder must end in a
        /// backslash; both the folder getter and the setter make sure it does.
        /// </summary>
        private const string ClientServicesLogFilename = "ClientServicesConfig.xml";

        /// <summary>
        /// Passed to the Blowfish object created for each row, which deciphers the hex-encoded
        /// secret columns.
        /// </summary>
        private const string HardCodedKey = "hardcodedkey";

        /// <summary>
        /// Name of the registry value that stores the chosen folder; deleting it makes
        /// GetClientServicesLogFolder fall back to the default folder.
        /// </summary>
        private const string BRANELORConfigXmlLocation = "BRANELORConfigXmlLocation";

        /// <summary>
        /// Evaluated on every access against the current folder, so it follows a folder change made
        /// through the setter.
        /// </summary>
        public DateTime LastModifiedDateTime => GetLastModifiedDateTime();

        /// <summary>
        /// Backed by the registry rather than a field: the getter reads the registry on each
        /// access, and the setter writes it and copies the existing file to the new folder.
        /// </summary>
        public string ClientServicesConfigFolderName
        {
            get
            {
                return GetClientServicesLogFolder();
            }
            set
            {
                SetClientServicesLogFolder(value);
            }
        }

        /// <summary>
        /// Example: a registry value of "D:\Cfg" gets a backslash added by the getter, giving
        /// "D:\Cfg\ClientServicesConfig.xml".
        /// </summary>
        public string ClientServicesConfigFileName => ClientServicesConfigFolderName + ClientServicesLogFilename;

        /// <summary>
        /// Receives the DBList table and is filled from the file only when the config file exists
        /// at construction.
        /// </summary>
        private readonly DataSet _configDs = new DataSet();

        /// <summary>
        /// Its schema is fixed in the constructor, so every column lookup in the row loop finds its
        /// column even when the file lacks that element; such a cell holds DBNull, whose ToString
        /// is empty, and that empty text is what triggers each default.
        /// </summary>
        private readonly DataTable _dbList = new DataTable();

        public List<MessageClass> MessagesList = new List<MessageClass>();

        /// <summary>
        /// Gets one entry per DBList row, in file order, from the constructor.
        /// </summary>
        public List<DbListTable> DbListArray = new List<DbListTable>();

        public ClientServicesConfigClass()
        {
            // The table name must match the row element name in the XML so that ReadXml loads the
            // rows into this table and its predefined columns.
            _dbList.TableName = "DBList";
            // Every column name indexed in the row loop has to be added here; indexing a DataRow
            // by a name that is not a column throws ArgumentException.
            _dbList.Columns.Add("DBListId");
            _dbList.Columns.Add("DBDescription");
            _dbList.Columns.Add("DBType");
            _dbList.Columns.Add("IntegrationTypes");
            _dbList.Columns.Add("DBString");
            _dbList.Columns.Add("DBServerName");
            _dbList.Columns.Add("DBName");
            _dbList.Columns.Add("DBUserName");
            _dbList.Columns.Add("DBPassword");
            _dbList.Columns.Add("CommonDBName");
            _dbList.Columns.Add("CommonDBServerName");
            _dbList.Columns.Add("CommonDBUserName");
            _dbList.Columns.Add("CommonDBPassword");
            _dbList.Columns.Add("ApiKey");
            _dbList.Columns.Add("ApiUserName");
            _dbList.Columns.Add("ApiPassword");
            _dbList.Columns.Add("ApiUrl");
            _dbList.Columns.Add("HubUrl");
            _dbList.Columns.Add("ProxyUrl");
            _dbList.Columns.Add("ProxyUsername");
            _dbList.Columns.Add("ProxyPassword");
            _dbList.Columns.Add("IntervalEmployeeChangesSeconds");
            _dbList.Columns.Add("IntervalRefreshSettingsSeconds");
            _dbList.Columns.Add("IntervalCheckPayrollSeconds");
            _dbList.Columns.Add("IntervalCheckLeaveSeconds");
            _dbList.Columns.Add("IntervalCheckTransImportSeconds");
            _dbList.Columns.Add("ExtraLogging");
            _dbList.Columns.Add("SFTPUrl");
            _dbList.Columns.Add("SFTPUsername");
            _dbList.Columns.Add("SFTPPassword");
            _dbList.Columns.Add("SSHFileLocation");
            _dbList.Columns.Add("SFTPIncomingFolder");
            _dbList.Columns.Add("SFTPOutgoingFolder");
            _dbList.Columns.Add("SFTPIncomingLeaveFolder");
            _dbList.Columns.Add("SFTPProxyUrl");
            _dbList.Columns.Add("SFTPProxyUsername");
            _dbList.Columns.Add("SFTPProxyPassword");
            _dbList.Columns.Add("IntervalSagePeopleCheckEmployeeChanges");
            _dbList.Columns.Add("IntervalSagePeopleCheckPayAdviceChanges");
            _dbList.Columns.Add("AusKeyXml");
            _dbList.Columns.Add("AusKeyIdentifier");
            _dbList.Columns.Add("AusKeyPassword");
            _dbList.Columns.Add("OrganisationName");
            _dbList.Columns.Add("ProductName");
            _dbList.Columns.Add("ProductVersion");
            _dbList.Columns.Add("MaxRetries");
            _dbList.Columns.Add("RetrySeconds");
            // CreateDirectory also creates missing parent folders, so a fresh machine gets the
            // folder and then simply finds no file.
            if (!Directory.Exists(ClientServicesConfigFolderName))
            {
                Directory.CreateDirectory(ClientServicesConfigFolderName);
            }
            if (File.Exists(ClientServicesConfigFileName))
            {
                // Runs before GetIsHosted, so a file without the flag gets an IsHosted element set
                // to false written back to disk; an existing flag is left unchanged.
                SaveIsHosted();
                var isHosted = GetIsHosted();
                // The extra column exists only for hosted files, which is why the loop indexes it
                // only under the same condition.
                if (isHosted)
                {
                    _dbList.Columns.Add("BypassSignalRforDatabase");
                }

                // The table must be in the DataSet before ReadXml is called, so that the file's
                // rows land in this schema.
                _configDs.Tables.Add(_dbList);
                // Malformed XML makes ReadXml throw, and the exception escapes the constructor.
                _configDs.ReadXml(ClientServicesConfigFileName);
                foreach (DataRow dbListRows in _dbList.Rows)
                {
                    // Secret values start empty and stay empty when the cell is blank or
                    // whitespace, so blank cells never reach the decipher call.
                    var dbPassword = "";
                    var commonDbPassword = "";
                    var apiUserName = "";
                    var apiPassword = "";
                    var proxyPassword = "";
                    var sftpPassword = "";
                    var sshFileLocation = "";
                    var sftpProxyPassword = "";
                    var ausKeyXml = "";
                    var ausKeyPassword = "";
                    // Null marks a non-hosted file; hosted files always get true or false further
                    // down.
                    bool? bypassSignalR = null;

                    // A new cipher object is created for each row, but every row is deciphered
                    // with the same key constant.
                    var enc = new Blowfish(HardCodedKey);
                    var intervalSpEmployeeChanges =
                        3600; //default to once an hour
                    var intervalSPPayAdviceChanges = 3600;
                    // On failure int.TryParse sets its out value to 0, so the default has to be
                    // assigned again; for example, a blank cell or "abc" yields 3600 seconds, not
                    // 0.
                    if (!int.TryParse(dbListRows["IntervalSagePeopleCheckEmployeeChanges"].ToString(),
                        out intervalSpEmployeeChanges))
                        intervalSpEmployeeChanges = 3600;
                    if (!int.TryParse(dbListRows["IntervalSagePeopleCheckPayAdviceChanges"].ToString(),
                        out intervalSPPayAdviceChanges))
                        intervalSPPayAdviceChanges = 3600;
                    // Ten columns are deciphered: the database, common database, API, proxy, SFTP
                    // and SFTP proxy passwords, the API user name, the SSH file location, and the
                    // AusKey XML and password. Their trimmed text is deciphered, while every other
                    // column is used exactly as stored and untrimmed.
                    if (dbListRows["DBPassword"].ToString().Trim() != "") dbPassword = enc.DecipherFromHexString(dbListRows["DBPassword"].ToString().Trim());
                    if (dbListRows["CommonDBPassword"].ToString().Trim() != "")
                        commonDbPassword = enc.DecipherFromHexString(dbListRows["CommonDBPassword"].ToString().Trim());
                    if (dbListRows["ApiUserName"].ToString().Trim() != "")
                        apiUserName = enc.DecipherFromHexString(dbListRows["ApiUserName"].ToString().Trim());
                    if (dbListRows["ApiPassword"].ToString().Trim() != "") apiPassword = enc.DecipherFromHexString(dbListRows["ApiPassword"].ToString().Trim());
                    if (dbListRows["ProxyPassword"].ToString().Trim() != "") proxyPassword = enc.DecipherFromHexString(dbListRows["ProxyPassword"].ToString().Trim());
                    if (dbListRows["SFTPPassword"].ToString().Trim() != "") sftpPassword = enc.DecipherFromHexString(dbListRows["SFTPPassword"].ToString().Trim());
                    if (dbListRows["SSHFileLocation"].ToString().Trim() != "") sshFileLocation = enc.DecipherFromHexString(dbListRows["SSHFileLocation"].ToString().Trim());
                    if (dbListRows["SFTPProxyPassword"].ToString().Trim() != "")
                        sftpProxyPassword = enc.DecipherFromHexString(dbListRows["SFTPProxyPassword"].ToString().Trim());
                    if (dbListRows["AusKeyXml"].ToString().Trim() != "")
                        ausKeyXml = enc.DecipherFromHexString(dbListRows["AusKeyXml"].ToString().Trim());
                    if (dbListRows["AusKeyPassword"].ToString().Trim() != "")
                        ausKeyPassword = enc.DecipherFromHexString(dbListRows["AusKeyPassword"].ToString().Trim());
                    if (isHosted)
                    {
                        // A blank cell means false; any other text goes through Convert.ToBoolean,
                        // which accepts "true" or "false" in any letter case and throws
                        // FormatException on text such as "1" or "yes".
                        bypassSignalR = dbListRows["BypassSignalRforDatabase"].ToString() == string.Empty ? false : Convert.ToBoolean(dbListRows["BypassSignalRforDatabase"].ToString());
                    }

                    // DBType is Meridian only for the exact, case-sensitive text "Meridian"; any
                    // other text, blank included, gives DbtypeFenteVik. A blank IntegrationTypes
                    // cell becomes "WebAPI", the five blank interval cells become 600 seconds, and
                    // a blank ExtraLogging cell becomes false. Non-blank numeric cells go through
                    // Convert.ToInt32, so text like "10m" throws FormatException and aborts the
                    // whole constructor, including the rows after it.
                    DbListArray.Add(new DbListTable(dbListRows["DBListId"].ToString(),
                                                    dbListRows["DBDescription"].ToString(),
                                                    dbListRows["DBType"].ToString() == "Meridian" ? DbTypeEnum.Meridian : DbTypeEnum.DbtypeFenteVik,
                                                    string.IsNullOrEmpty(dbListRows["IntegrationTypes"].ToString()) ? IntegrationTypeEnum.WebAPI.ToString() : dbListRows["IntegrationTypes"].ToString(),
                                                    dbListRows["DBString"].ToString(),
                                                    dbListRows["DBServerName"].ToString(),
                                                    dbListRows["DBName"].ToString(),
                                                    dbListRows["DBUserName"].ToString(),
                                                    dbPassword,
                                                    dbListRows["CommonDBName"].ToString(),
                                                    dbListRows["CommonDBServerName"].ToString(),
                                                    dbListRows["CommonDBUserName"].ToString(),
                                                    commonDbPassword,
                                                    bypassSignalR,
                                                    dbListRows["ApiKey"].ToString(),
                                                    apiUserName,
                                                    apiPassword,
                                                    dbListRows["ApiUrl"].ToString(),
                                                    dbListRows["HubUrl"].ToString(),
                                                    dbListRows["ProxyUrl"].ToString(),
                                                    dbListRows["ProxyUsername"].ToString(),
                                                    proxyPassword,
                                                    string.IsNullOrEmpty(dbListRows["IntervalEmployeeChangesSeconds"].ToString()) ? 600 : Convert.ToInt32(dbListRows["IntervalEmployeeChangesSeconds"].ToString()),
                                                    string.IsNullOrEmpty(dbListRows["IntervalRefreshSettingsSeconds"].ToString()) ? 600 : Convert.ToInt32(dbListRows["IntervalRefreshSettingsSeconds"].ToString()),
                                                    string.IsNullOrEmpty(dbListRows["IntervalCheckPayrollSeconds"].ToString()) ? 600 : Convert.ToInt32(dbListRows["IntervalCheckPayrollSeconds"].ToString()),
                                                    string.IsNullOrEmpty(dbListRows["IntervalCheckLeaveSeconds"].ToString()) ? 600 : Convert.ToInt32(dbListRows["IntervalCheckLeaveSeconds"].ToString()),
                                                    Convert.ToInt32(dbListRows["IntervalCheckTransImportSeconds"] != null && !string.IsNullOrEmpty(dbListRows["IntervalCheckTransImportSeconds"].ToString()) ? dbListRows["IntervalCheckTransImportSeconds"].ToString() : 600.ToString()), //some clients are having a few null values. In this case, default to 10 minutes
                                                    string.IsNullOrEmpty(dbListRows["ExtraLogging"].ToString()) ? false : Convert.ToBoolean(dbListRows["ExtraLogging"].ToString()),
                                                    dbListRows["SFTPUrl"].ToString(),
                                                    dbListRows["SFTPUsername"].ToString(),
                                                    sftpPassword,
                                                    sshFileLocation,
                                                    dbListRows["SFTPIncomingFolder"].ToString(),
                                                    dbListRows["SFTPOutgoingFolder"].ToString(),
                                                    dbListRows["SFTPIncomingLeaveFolder"].ToString(),
                                                    dbListRows["SFTPProxyUrl"].ToString(),
                                                    dbListRows["SFTPProxyUsername"].ToString(),
                                                    sftpProxyPassword,
                                                    intervalSpEmployeeChanges,
                                                    intervalSPPayAdviceChanges,
                                                    new SbrConfiguration()
                                                    {
                                                        AusKeyXml = ausKeyXml,
                                                        AusKeyIdentifier = dbListRows["AusKeyIdentifier"].ToString(),
                                                        AusKeyPassword = ausKeyPassword,
                                                        OrganisationName = "TelmeVan",
                                                        ProductName = "BRANELOR",
                                                        ProductVersion = Application.ProductVersion,
                                                        MaxRetries = !string.IsNullOrEmpty(dbListRows["MaxRetries"].ToString()) ? Convert.ToInt32(dbListRows["MaxRetries"].ToString()) : 3,
                                                        RetrySeconds = !string.IsNullOrEmpty(dbListRows["RetrySeconds"].ToString()) ? Convert.ToInt32(dbListRows["RetrySeconds"].ToString()) : 120
                                                    }
                                                    ));
                }
            }
        }

        /// <summary>
        /// Parses the whole file again, separately from the DataSet, and only the first IsHosted
        /// element anywhere in the document counts. A missing file or a missing element gives
        /// false, and text other than true or false throws FormatException.
        /// </summary>
        public bool GetIsHosted()
        {
            var isHosted = false;
            if (File.Exists(ClientServicesConfigFileName))
            {
                var xDoc = new XmlDocument();
                xDoc.Load(ClientServicesConfigFileName);
                if (xDoc.GetElementsByTagName("IsHosted").Count != 0)
                {
                    isHosted = Convert.ToBoolean(xDoc.GetElementsByTagName("IsHosted").Item(0).InnerText);

                }
            }

            return isHosted;
        }

        /// <summary>
        /// Adds the flag only when no IsHosted element exists, and saves the file only in that
        /// case. A call with true on a file that already holds false changes nothing. bool.ToString
        /// writes "True" or "False", and GetIsHosted reads either one back because
        /// Convert.ToBoolean ignores letter case.
        /// </summary>
        public void SaveIsHosted(bool? IsHosted = null)
        {
            if (File.Exists(ClientServicesConfigFileName))
            {
                var xDoc = new XmlDocument();
                xDoc.Load(ClientServicesConfigFileName);
                // NewDataSet is the root name that DataSet uses by default when writing XML; if
                // the document has any other root, root is null and PrependChild throws
                // NullReferenceException.
                var root = xDoc.SelectSingleNode("//NewDataSet");
                if (xDoc.GetElementsByTagName("IsHosted").Count == 0)
                {
                    var prependNode = xDoc.CreateElement("IsHosted");
                    prependNode.InnerText = IsHosted == null ? "false" : IsHosted.Value.ToString();
                    root.PrependChild(prependNode);
                    //Save the document
                    xDoc.Save(ClientServicesConfigFileName);
                }
            }
        }

        /// <summary>
        /// Does nothing when the given text equals the current folder text. A null or empty name
        /// clears the registry value, so the default folder applies again; a non-empty name must be
        /// an existing directory. Opening the Software key for writing requires permission to
        /// change local-machine settings.
        /// </summary>
        public void SetClientServicesLogFolder(string FolderName)
        {
            var localMachineRegistryKey = Registry.LocalMachine.OpenSubKey("Software", true);
            var clientServicesLogFolder = ClientServicesConfigFolderName;
            if (FolderName != clientServicesLogFolder)
            {
                //Validate folder name
                if (!string.IsNullOrEmpty(FolderName) && !Directory.Exists(FolderName))
                {
                    // This check comes before any registry change, so a bad name leaves the
                    // registry untouched.
                    throw new Exception("Folder doesn't exist, or cannot be accessed: " + FolderName);
                }
                // Built from the old folder before the registry changes, so the copy below reads
                // the file from its current location.
                var sourcePathName = clientServicesLogFolder + ClientServicesLogFilename;
                var galnomexRegistryKey = localMachineRegistryKey.OpenSubKey("Galnomex", true);
                if (galnomexRegistryKey == null)
                {
                    // The key is opened again below instead of using the key this call returns; if
                    // it still cannot be opened, a non-empty name throws, while an empty name
                    // returns without changing anything.
                    localMachineRegistryKey.CreateSubKey("Galnomex");
                }
                galnomexRegistryKey = localMachineRegistryKey.OpenSubKey("Galnomex", true);
                if (galnomexRegistryKey == null)
                {
                    if (!string.IsNullOrEmpty(FolderName))
                    {
                        throw new Exception("Unable to create Galnomex settings folder.");
                    }
                }
                else
                {
                    if (!string.IsNullOrEmpty(FolderName))
                    {
                        //make sure we have a folder (with trailing backslash) and copy existing log file if any to the new folder
                        if (!FolderName.EndsWith(@"\")) FolderName = FolderName + @"\";
                        if (Directory.Exists(FolderName))
                        {
                            if (File.Exists(sourcePathName))
                            {
                                // Overwrites any config file already in the new folder, and the
                                // old file stays where it was. When there is no old file, the
                                // folder is still saved, and a later constructor then starts with
                                // no rows.
                                File.Copy(sourcePathName, FolderName + ClientServicesLogFilename, true);
                            }
                            //Save the new folder name
                            galnomexRegistryKey.SetValue(BRANELORConfigXmlLocation, FolderName);
                        }
                        else
                        {
                            throw new Exception("Cannot find folder " + FolderName);
                        }
                    }
                    else
                    {
                        //Clear the registry entry
                        galnomexRegistryKey.DeleteValue(BRANELORConfigXmlLocation, false);
                    }
                }
            }
        }

        /// <summary>
        /// Opens both keys read-only. A missing subkey or a missing value yields the default
        /// folder, and a stored value "E:\Data" is returned as "E:\Data\".
        /// </summary>
        public string GetClientServicesLogFolder()
        {
            var registryKey = Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Galnomex");
            if (registryKey == null) return ClientServicesLogFolderDefault;
            var configFolder = registryKey.GetValue(BRANELORConfigXmlLocation);
            if (configFolder == null) return ClientServicesLogFolderDefault;
            // Convert.ToString also formats a value stored as a non-string registry type, so the
            // result is always text.
            var clientServicesConfigFolder = Convert.ToString(configFolder);
            if (!clientServicesConfigFolder.EndsWith(@"\"))
                clientServicesConfigFolder += @"\";
            return clientServicesConfigFolder;
        }

        /// <summary>
        /// FileInfo does not throw for a missing file; LastWriteTime then returns the framework's
        /// fixed placeholder time, in local time, rather than raising an exception.
        /// </summary>
        public DateTime GetLastModifiedDateTime()
        {
            FileInfo fi = new FileInfo(ClientServicesConfigFileName);
            try
            {
                return fi.LastWriteTime;
            }
            finally
            {
                fi = null;
            }
        }

    }

    /// <summary>
    /// A flat settings record built from one DBList row. Alongside the file values it carries
    /// run-time state (SuccessfullyConnected, FailCount and the Previous times) that no constructor
    /// sets, so these start at false, 0 and DateTime.MinValue.
    /// </summary>
    public class DbListTable
    {
        /// <summary>
        /// Leaves every property at its default, including null ApiConnection and SbrConfig.
        /// </summary>
        public DbListTable()
        {
        }

        #region "CONSTRUCTORS"
        /// <summary>
        /// Arguments are matched by position in the long call in the configuration constructor, so
        /// swapping two string parameters here would still compile and silently misplace values.
        /// The eight API and proxy values are not stored as DbListTable properties; they are
        /// bundled into ApiConnection.
        /// </summary>
        public DbListTable(string dbListId,
                           string dbDescription,
                           DbTypeEnum dbType,
                           string integrationTypes,
                           string dbString,
                           string dbServerName,
                           string dbName,
                           string dbUserName,
                           string dbPassword,
                           string commonDbName,
                           string commonDbServerName,
                           string commonDbUserName,
                           string commonDbPassword,
                           bool? bypassSignalR,
                           string apiKey,
                           string apiUserName,
                           string apiPassword,
                           string apiUrl,
                           string hubUrl,
                           string proxyUrl,
                           string proxyUsername,
                           string proxyPassword,
                           int intervalEmployeeChangesSeconds,
                           int intervalRefreshSettingsSeconds,
                           int intervalCheckPayrollSeconds,
                           int intervalCheckLeaveSeconds,
                           int intervalCheckTransImportSeconds,
                           bool extraLogging,
                           string sftpUrl,
                           string sftpUsername,
                           string sftpPassword,
                           string sSHFileLocation,
                           string sftpIncomingFolder,
                           string sftpOutgoingFolder,
                           string sftpIncomingLeaveFolder,
                           string sftpProxyUrl,
                           string sftpProxyUsername,
                           string sftpProxyPassword,
                           int intervalSagePeopleCheckEmployeeChanges,
                           int intervalSagePeopleCheckPayAdviceChanges,
                           SbrConfiguration sbrConfig)
        {
            DbListId = dbListId;
            DbDescription = dbDescription;
            IntegrationTypes = integrationTypes;
            DbType = dbType;
            DbString = dbString;
            DbServerName = dbServerName;
            DbName = dbName;
            DbUserName = dbUserName;
            DbPassword = dbPassword;
            CommonDbName = commonDbName;
            CommonDbServerName = commonDbServerName;
            CommonDbUserName = commonDbUserName;
            CommonDbPassword = commonDbPassword;
            BypassSignalRforDatabase = bypassSignalR;
            IntervalEmployeeChangesSeconds = intervalEmployeeChangesSeconds;
            IntervalRefreshSettingsSeconds = intervalRefreshSettingsSeconds;
            IntervalCheckPayrollSeconds = intervalCheckPayrollSeconds;
            IntervalCheckLeaveSeconds = intervalCheckLeaveSeconds;
            IntervalCheckTransImportSeconds = intervalCheckTransImportSeconds;
            ExtraLogging = extraLogging;
            SFTPUrl = sftpUrl;
            SFTPUsername = sftpUsername;
            SFTPPassword = sftpPassword;
            SSHFileLocation = sSHFileLocation;
            SFTPIncomingFolder = sftpIncomingFolder;
            SFTPOutgoingFolder = sftpOutgoingFolder;
            SFTPIncomingLeaveFolder = sftpIncomingLeaveFolder;
            SFTPProxyUrl = sftpProxyUrl;
            SFTPProxyUsername = sftpProxyUsername;
            SFTPProxyPassword = sftpProxyPassword;
            IntervalSagePeopleCheckEmployeeChanges = intervalSagePeopleCheckEmployeeChanges;
            IntervalSagePeopleCheckPayAdviceChanges = intervalSagePeopleCheckPayAdviceChanges;
            // The API key, credentials, URLs and proxy settings live only in this object;
            // DbListTable keeps no separate copies of them.
            ApiConnection = new ApiConnectClass(apiKey,
                                                apiUserName,
                                                apiPassword,
                                                apiUrl,
                                                hubUrl,
                                                proxyUrl,
                                                proxyUsername,
                                                proxyPassword);

            SbrConfig = sbrConfig;
        }
        #endregion
        public string DbListId { get; set; }
        public string DbDescription { get; set; }
        public DbTypeEnum DbType { get; set; }
        public string IntegrationTypes { get; set; }
        public string DbString { get; set; }
        public string DbServerName { get; set; }
        public string DbName { get; set; }
        public string DbUserName { get; set; }
        public string DbPassword { get; set; }
        public string CommonDbName { get; set; }
        public string CommonDbServerName { get; set; }
        public string CommonDbUserName { get; set; }
        public string CommonDbPassword { get; set; }
        /// <summary>
        /// Null for rows from a non-hosted file, and true or false for rows from a hosted one.
        /// </summary>
        public bool? BypassSignalRforDatabase { get; set; }
        public bool SuccessfullyConnected { get; set; }
        public int FailCount { get; set; }
        public DateTime PreviousPostLookupsDateTime { get; set; }
        public int IntervalEmployeeChangesSeconds { get; set; }//period between checks for new and updated employees
        public DateTime PreviousEmployeeChangesDateTime { get; set; }//last time checked for new and updated employees
        public int IntervalRefreshSettingsSeconds { get; set; }//period between checks for new configurations
        public DateTime PreviousRefreshSettingsDateTime { get; set; }//last time checked for new configurations
        public int IntervalCheckPayrollSeconds { get; set; }
        public DateTime PreviousCheckPayrollDateTime { get; set; }
        public int IntervalCheckLeaveSeconds { get; set; }
        public DateTime PreviousCheckLeaveDateTime { get; set; }
        /// <summary>
        /// The loader sets 600 when the cell is blank or absent.
        /// </summary>
        public int IntervalCheckTransImportSeconds { get; set; }
        public DateTime PreviousCheckTransImportDateTime { get; set; }
        public DateTime PreviousCheckSBRDateTime { get; set; }
        public bool ExtraLogging { get; set; }
        public string SFTPUrl { get; set; }
        public string SFTPUsername { get; set; }
        public string SFTPPassword { get; set; }
        public string SSHFileLocation { get; set; }
        public string SFTPIncomingFolder { get; set; }
        public string SFTPOutgoingFolder { get; set; }
        public string SFTPIncomingLeaveFolder { get; set; }
        public string SFTPProxyUrl { get; set; }
        public string SFTPProxyUsername { get; set; }
        public string SFTPProxyPassword { get; set; }
        /// <summary>
        /// The loader sets 3600 when the cell is blank or not an integer; the matching Previous
        /// property holds the last check time and starts at DateTime.MinValue.
        /// </summary>
        public int IntervalSagePeopleCheckEmployeeChanges { get; set; }
        public DateTime PreviousIntervalSagePeopleCheckEmployeeChanges { get; set; }
        public int IntervalSagePeopleCheckPayAdviceChanges { get; set; }
        public DateTime PreviousIntervalSagePeopleCheckPayAdviceChanges { get; set; }
        /// <summary>
        /// Set by the long constructor and null after the parameterless one.
        /// </summary>
        public ApiConnectClass ApiConnection { get; set; }
        public SbrConfiguration SbrConfig { get; set; }

    }

    public class ApiConnectClass
    {
        public ApiConnectClass()
        {
        }

        /// <summary>
        /// Sets only the key; every other property stays null.
        /// </summary>
        public ApiConnectClass(string apiKey)
        {
            ApiKey = apiKey;
        }

        public ApiConnectClass(string apiKey,
                               string userName,
                               string password,
                               string apiUrl,
                               string hubUrl,
                               string proxyUrl,
                               string proxyUsername,
                               string proxyPassword)
        {
            ApiKey = apiKey;
            UserName = userName;
            Password = password;
            Url = apiUrl;
            HubUrl = hubUrl;
            ProxyUrl = proxyUrl;
            ProxyUsername = proxyUsername;
            ProxyPassword = proxyPassword;
        }

        public string ApiKey { get; set; }
        /// <summary>
        /// Parsed again on every access: text that is not a GUID, empty text included, throws
        /// FormatException, and a null ApiKey throws ArgumentNullException.
        /// </summary>
        public Guid ApiKeyGuid => Guid.Parse(ApiKey);
        public string UserName { get; set; }
        public string Password { get; set; }
        public string Url { get; set; }
        public string HubUrl { get; set; }
        public string ProxyUrl { get; set; }
        public string ProxyUsername { get; set; }
        public string ProxyPassword { get; set; }
    }

    /// <summary>
    /// MessageType is stored as free text rather than as a MessageEnum value.
    /// </summary>
    public class MessageClass
    {
        public MessageClass()
        {
        }
        public MessageClass(string dbDescription, DateTime messageDate, string messageType, string messageDetails)
        {
            DbDescription = dbDescription;
            MessageDate = messageDate;
            MessageType = messageType;
            MessageDetails = messageDetails;
        }
        public string DbDescription { get; set; }
        public DateTime MessageDate { get; set; }
        public string MessageType { get; set; }
        public string MessageDetails { get; set; }
    }

    /// <summary>
    /// The configuration loader fills this with MaxRetries 3 and RetrySeconds 120 when those cells
    /// are blank, and leaves WorkingDirectory unset.
    /// </summary>
    public class SbrConfiguration
    {
        public string AusKeyXml { get; set; }
        public string AusKeyIdentifier { get; set; }
        public string AusKeyPassword { get; set; }
        public string OrganisationName { get; set; }
        public string ProductName { get; set; }
        /// <summary>
        /// The setter discards its value, so ProductVersion always reports the running
        /// application's version, whatever is assigned to it.
        /// </summary>
        public string ProductVersion { get => Application.ProductVersion; set { } }
        public int MaxRetries { get; set; }
        public int RetrySeconds { get; set; }
        public string WorkingDirectory { get; set; }

        public SbrConfiguration()
        {

        }
    }

    /// <summary>
    /// Error and Information are aliases with the same underlying values as MeError (0) and MeLog
    /// (1), so they compare equal to them, and ToString on such a value may return either name.
    /// </summary>
    public enum MessageEnum
    {
        MeError,
        MeLog,
        Error = MeError,
        Information = MeLog,
    }

    public enum DbTypeEnum
    {
        // The SQL Server payroll database, for both gateways; its name is the --dbtype text and
        // the DBType text of the config file.
        Meridian,
        /// <summary>
        /// Any DBType text in the file other than exactly "Meridian", blank included, is loaded as
        /// this value.
        /// </summary>
        DbtypeFenteVik,
    }

    /// <summary>
    /// The loader keeps IntegrationTypes as text rather than as this enum; only WebAPI's name is
    /// used, as the default text for a blank cell.
    /// </summary>
    public enum IntegrationTypeEnum
    {
        WebAPI,
        ATO,
        SagePeople,
        SBR
    }
}
