' Runs one data-load or metadata request against an external data source for a remote web service,
' then posts the outcome back to that service over HTTP. Each public operation opens an
' impersonation scope from DataLoadInfo and dispatches on DataLoadInfo.DataConnectionType to a
' per-source class. It turns any exception into a message string and sends a callback carrying the
' session key and hub request id, so the server can match the reply to its request. LoadData is
' the long path: it writes into the shared Result, reports success or failure by ExitCode, and
' then logs the session out. Outgoing calls are built in one of two ways: directly in
' InitializeDataLoad, or through CreateWebServiceRequest, which applies proxy settings, the
' session authorization and a JSON body. AbortTask only sets a flag, which is exposed through
' MustAbort and read by LoadData when it classifies a failure.
Imports [Global]
Imports [Global].Enums
Imports System.IO
Imports System.Net
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization

Namespace DataLoaderServiceCore

''' <summary>
''' Holds the state of one request: its input, the log and exit code, the server-side table name,
''' and the abort flag.
''' </summary>
Public Class DataLoader

    Public DataLoadInfo As DataLoadInfo
    ''' <summary>
    ''' Created in the constructor and handed to the data sources (LoadData passes Me, previews pass
    ''' Result), so their log lines and the exit code end up in one object.
    ''' </summary>
    Public Result As DataLoaderResult
    ''' <summary>
    ''' Assigned by InitializeDataLoad from the server's reply. ReportSuccess, ReportFailure and
    ''' DeleteDataImport put it in their URL or payload.
    ''' </summary>
    Public DataLoadTable As String

    ''' <summary>
    ''' Set only by AbortTask and never cleared. It is read by MustAbort and by LoadData's error
    ''' handling.
    ''' </summary>
    Private _MustAbort As Boolean
    Private _UniqueKey As String

    Public ReadOnly Property UniqueKey As String
        Get
            ' Created lazily on first read. A GUID string is never empty, so every later read
            ' returns the same value.
            If String.IsNullOrEmpty(_UniqueKey) Then
                _UniqueKey = Guid.NewGuid().ToString()
            End If

            Return _UniqueKey
        End Get
    End Property

#Region " Constructors "

    ''' <summary>
    ''' DataLoadInfo must be assigned before the time request, because CreateWebServiceRequest reads
    ''' its session key for the authorization header.
    ''' </summary>
    Public Sub New(pDataLoadInfo As DataLoadInfo)
        DataLoadInfo = pDataLoadInfo
        Result = New DataLoaderResult()

        Try
            ' The offset is server UTC minus local UTC. For example, a server clock of 12:00:05
            ' against a local 12:00:00 stores +5 seconds on the output log.
            Dim lUtcServer As DateTime = WebServiceRequest(Of DateTime)("Common/UTC", "GET")
            Result.OutputLog.TimeOffset = lUtcServer.Subtract(DateTime.UtcNow)
        Catch ex As Exception
            ' A failed sync is not fatal: the offset is left unset, the warning goes into the log,
            ' and construction completes.
            Result.OutputLog.NewLine("Unable to synchronize time with server.", True, FormattingOptions.Foreground_Yellow)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Load the data from the data source.
    ''' </summary>
    Public Function LoadData() As DataLoaderResult

        Result.OutputLog.NewLine("Start of data upload")

        ' Stays 0 if the connection type matches no Case, because the Select then falls through
        ' without error.
        Dim lRows As Integer = 0
        Dim lStartTime As DateTime = DateTime.Now
        Try
            ' The impersonation scope covers only the source access. It is disposed before the
            ' summary lines and before every server call that follows.
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "access"
                        ' Each loading source receives this loader, so it can reach Result,
                        ' DataLoadInfo, DataLoadTable and MustAbort.
                        lRows = DataSourceAccess.DoDataLoad(Me)
                    Case "amazonredshift"
                        lRows = DataSourceAmazonRedShift.DoDataLoad(Me)
                    Case "apachehive1"
                        lRows = DataSourceApacheHive1.DoDataLoad(Me)
                    Case "cassandra"
                        lRows = DataSourceCassandra.DoDataLoad(Me)
                    Case "ldap"
                        lRows = DataSourceLDAP.DoDataLoad(Me)
                    Case "mongodb"
                        lRows = DataSourceMongoDB.DoDataLoad(Me)
                    Case "mongodbshell"
                        lRows = DataSourceMongoDBShell.DoDataLoad(Me)
                    Case "mysql"
                        lRows = DataSourceMySql.DoDataLoad(Me)
                    Case "odbc"
                        lRows = DataSourceOdbc.DoDataLoad(Me)
                    Case "oracle"
                        lRows = DataSourceOracle.DoDataLoad(Me)
                    Case "postgresql"
                        lRows = DataSourcePostgreSQL.DoDataLoad(Me)
                    Case "sqlserver"
                        lRows = DataSourceSQLServer.DoDataLoad(Me)
                End Select
            End Using

            ' Measured in local time, and only the Hours, Minutes and Seconds components are
            ' printed. A run of 1 day 2 h 3 min 4 s therefore shows as 02:03:04.
            Dim lDuration = DateTime.Now.Subtract(lStartTime)

            Result.OutputLog.NewLine("Done!")
            Result.OutputLog.NewLine("Rows sent:" & vbTab & lRows)
            Result.OutputLog.NewLine("Duration:" & vbTab & lDuration.Hours.ToString("00") & ":" & lDuration.Minutes.ToString("00") & ":" & lDuration.Seconds.ToString("00"))
        Catch ex As Exception
            ' A numeric message is taken as an exit code. An exception whose Message is "42" sets
            ' ExitCode to 42, and that message is not written to the log.
            If IsNumeric(ex.Message) Then
                Result.ExitCode = CInt(ex.Message)
            ElseIf _MustAbort Then
                Result.ExitCode = Enums.ErrorCodes.TaskAborted
            Else
                Result.OutputLog.NewLine($"{ex.Message}")
                Result.ExitCode = Enums.ErrorCodes.UnknownError
            End If

            ' Tested on ExitCode rather than on the flag, so a numeric message equal to
            ' TaskAborted also writes the cancel line.
            If Result.ExitCode = Enums.ErrorCodes.TaskAborted Then
                Result.OutputLog.NewLine("Refresh canceled by user.")
            ElseIf ex.InnerException IsNot Nothing Then
                Result.OutputLog.NewLine(ex.InnerException.Message)
            End If

        End Try

        Result.OutputLog.NewLine("End of data upload")

        ' Zero means success. Any other value is reported as a failure, whether it was set in the
        ' Catch above or on Result during the load.
        If Result.ExitCode = 0 Then
            ReportSuccess()
        Else
            ReportFailure()
        End If

        ' Runs after both outcomes. Its errors, like those of the report calls, are only logged,
        ' so they do not replace the Result returned.
        Logout()

        Return Result
    End Function

    ''' <summary>
    ''' Test the connection with the data source.
    ''' </summary>
    Public Sub TestConnection()
        ' Replaced by "Success" only when the Select completes without throwing, which includes a
        ' type that matches no Case.
        Dim lMessage = "Unknown error"
        Try
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "access"
                        DataSourceAccess.TestConnection(DataLoadInfo)
                    Case "amazonredshift"
                        DataSourceAmazonRedShift.TestConnection(DataLoadInfo)
                    Case "apachehive1"
                        DataSourceApacheHive1.TestConnection(DataLoadInfo)
                    Case "cassandra"
                        DataSourceCassandra.TestConnection(DataLoadInfo)
                    Case "ldap"
                        DataSourceLDAP.TestConnection(DataLoadInfo)
                    Case "mongodb"
                        DataSourceMongoDB.TestConnection(DataLoadInfo)
                    Case "mongodbshell"
                        DataSourceMongoDBShell.TestConnection(DataLoadInfo)
                    Case "mysql"
                        DataSourceMySql.TestConnection(DataLoadInfo)
                    Case "odbc"
                        DataSourceOdbc.TestConnection(DataLoadInfo)
                    Case "oracle"
                        DataSourceOracle.TestConnection(DataLoadInfo)
                    Case "postgresql"
                        DataSourcePostgreSQL.TestConnection(DataLoadInfo)
                    Case "sqlserver"
                        DataSourceSQLServer.TestConnection(DataLoadInfo)
                End Select
            End Using

            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message
            ' The inner message is appended after a space. An outer "Connection failed" with an
            ' inner "Timeout" becomes "Connection failed Timeout".
            If (ex.InnerException IsNot Nothing) Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            ' VB infers the anonymous type's property names from the member and variable names.
            ' The JSON keys are therefore "TalvoLioSessionKey", "TalvoLioHubRequestId" and
            ' "lMessage", and renaming a local here changes the payload the server receives.
            WebServiceRequest("DataLoader/TestDataConnectionCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage})
        Catch ex As Exception
            ' A lost callback is recorded in both the server log and the Windows event log and is
            ' never rethrown, so the caller of this Sub sees no error.
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of test connection.", ex, LogSeverity.Error)
            LogWindowsEvent("TestConnection result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the list of available servers.
    ''' </summary>
    Public Sub GetServers()
        ' Starts as "Success" instead of "Unknown error". Any type other than sqlserver therefore
        ' reports Success with an empty list.
        Dim lMessage = "Success"
        Dim lServers As New List(Of String)
        Try
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "sqlserver"
                        lServers = DataSourceSQLServer.GetServers(DataLoadInfo)
                End Select
            End Using
        Catch ex As Exception
            lMessage = ex.Message
            If (ex.InnerException IsNot Nothing) Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            ' The JSON keys come from the inferred names: the two DataLoadInfo properties, plus
            ' lMessage and lServers.
            WebServiceRequest("DataLoader/GetServersCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage, lServers})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetServers.", ex, LogSeverity.Error)
            LogWindowsEvent("GetServers result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the list of available databases.
    ''' </summary>
    Public Sub GetDatabases()
        ' Replaced by "Success" only after the Select finishes; an exception leaves its own text
        ' here.
        Dim lMessage = "Unknown error"
        Dim lDatabases As New List(Of String)
        Try
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "sqlserver"
                        lDatabases = DataSourceSQLServer.GetDatabases(DataLoadInfo)
                    Case "amazonredshift"
                        lDatabases = DataSourceAmazonRedShift.GetDatabases(DataLoadInfo)
                    Case "oracle"
                        ' Oracle's services are returned in the databases slot of the same
                        ' callback.
                        lDatabases = DataSourceOracle.GetServices(DataLoadInfo)
                    Case "mysql"
                        lDatabases = DataSourceMySql.GetDatabases(DataLoadInfo)
                    Case "odbc"
                        lDatabases = DataSourceOdbc.GetDatabases(DataLoadInfo)
                    Case "postgresql"
                        lDatabases = DataSourcePostgreSQL.GetDatabases(DataLoadInfo)
                End Select
            End Using

            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message
            If (ex.InnerException IsNot Nothing) Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            ' On failure lDatabases is still the empty list created above, so the server always
            ' receives a list field.
            WebServiceRequest("DataLoader/GetDatabasesCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage, lDatabases})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetDatabases.", ex, LogSeverity.Error)
            LogWindowsEvent("GetDatabases result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the list of available tables.
    ''' </summary>
    Public Sub GetTables()
        Dim lMessage = "Unknown error"

        ' Sent as an empty list when loading fails or for ldap, which has no Case in this Select.
        Dim lTables As New List(Of String)
        Try
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "access"
                        lTables = DataSourceAccess.GetTables(DataLoadInfo)
                    Case "amazonredshift"
                        lTables = DataSourceAmazonRedShift.GetTables(DataLoadInfo)
                    Case "apachehive1"
                        lTables = DataSourceApacheHive1.GetTables(DataLoadInfo)
                    Case "cassandra"
                        lTables = DataSourceCassandra.GetTables(DataLoadInfo)
                    Case "sqlserver"
                        lTables = DataSourceSQLServer.GetTables(DataLoadInfo)
                    Case "oracle"
                        lTables = DataSourceOracle.GetTables(DataLoadInfo)
                    Case "mysql"
                        lTables = DataSourceMySql.GetTables(DataLoadInfo)
                    Case "mongodb"
                        lTables = DataSourceMongoDB.GetTables(DataLoadInfo)
                    Case "mongodbshell"
                        lTables = DataSourceMongoDBShell.GetTables(DataLoadInfo)
                    Case "odbc"
                        lTables = DataSourceOdbc.GetTables(DataLoadInfo)
                    Case "postgresql"
                        lTables = DataSourcePostgreSQL.GetTables(DataLoadInfo)
                End Select
            End Using

            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message
            If (ex.InnerException IsNot Nothing) Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            ' The payload pairs lMessage with lTables. The server must read the message to tell an
            ' empty result from a failure.
            WebServiceRequest("DataLoader/GetTablesCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage, lTables})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetTables.", ex, LogSeverity.Error)
            LogWindowsEvent("GetTables result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the list of columns of a given table.
    ''' </summary>
    Public Sub GetTableColumns()
        Dim lMessage = "Unknown error"

        ' Stays an empty list for ldap and for any failure before a source returns.
        Dim lDataTableColumnInfos As New List(Of DataTableColumnInfo)
        Try
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "access"
                        lDataTableColumnInfos = DataSourceAccess.GetTableColumns(DataLoadInfo)
                    Case "amazonredshift"
                        lDataTableColumnInfos = DataSourceAmazonRedShift.GetTableColumns(DataLoadInfo)
                    Case "apachehive1"
                        lDataTableColumnInfos = DataSourceApacheHive1.GetTableColumns(DataLoadInfo)
                    Case "cassandra"
                        lDataTableColumnInfos = DataSourceCassandra.GetTableColumns(DataLoadInfo)
                    Case "sqlserver"
                        lDataTableColumnInfos = DataSourceSQLServer.GetTableColumns(DataLoadInfo)
                    Case "oracle"
                        lDataTableColumnInfos = DataSourceOracle.GetTableColumns(DataLoadInfo)
                    Case "mysql"
                        lDataTableColumnInfos = DataSourceMySql.GetTableColumns(DataLoadInfo)
                    Case "mongodb"
                        lDataTableColumnInfos = DataSourceMongoDB.GetTableColumns(DataLoadInfo)
                    Case "mongodbshell"
                        lDataTableColumnInfos = DataSourceMongoDBShell.GetTableColumns(DataLoadInfo)
                    Case "odbc"
                        lDataTableColumnInfos = DataSourceOdbc.GetTableColumns(DataLoadInfo)
                    Case "postgresql"
                        lDataTableColumnInfos = DataSourcePostgreSQL.GetTableColumns(DataLoadInfo)
                End Select
            End Using

            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message

            If ex.InnerException IsNot Nothing Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            ' Column infos are serialized as objects, using the public members of
            ' DataTableColumnInfo as JSON keys.
            WebServiceRequest("DataLoader/GetTableColumnsCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage, lDataTableColumnInfos})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetTableColumns.", ex, LogSeverity.Error)
            LogWindowsEvent("GetTableColumns result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Get a preview of the rows of a table.
    ''' </summary>
    Public Sub GetDataPreview()
        ' This is typed as Object because the mongodbshell branch stores the script result
        ' directly. That result skips the column-name checks and the PelneliaTable conversion
        ' below.
        Dim lPelneliaTable As Object = Nothing
        Try
            ' Stays Nothing for mongodbshell and for unmatched types. The name checks are then
            ' skipped, and for an unmatched type a null table is sent.
            Dim lData As DataTable = Nothing
            Using lImpersonator = DataLoadInfo.GetImpersonator()
                Select Case DataLoadInfo.DataConnectionType
                    Case "access"
                        ' Most sources get Result so that messages they write go into the same
                        ' output log as a load. LDAP is called without it.
                        lData = DataSourceAccess.PreviewData(DataLoadInfo, Result)
                    Case "amazonredshift"
                        lData = DataSourceAmazonRedShift.PreviewData(DataLoadInfo, Result)
                    Case "apachehive1"
                        lData = DataSourceApacheHive1.PreviewData(DataLoadInfo, Result)
                    Case "cassandra"
                        lData = DataSourceCassandra.PreviewData(DataLoadInfo, Result)
                    Case "ldap"
                        lData = DataSourceLDAP.PreviewData(DataLoadInfo)
                    Case "mongodb"
                        lData = DataSourceMongoDB.PreviewData(DataLoadInfo, Result)
                    Case "mongodbshell"
                        lPelneliaTable = MongoDBShellHelper.ExecuteScript(DataLoadInfo.Query, DataLoadInfo)
                    Case "mysql"
                        lData = DataSourceMySql.PreviewData(DataLoadInfo, Result)
                    Case "odbc"
                        lData = DataSourceOdbc.PreviewData(DataLoadInfo, Result)
                    Case "oracle"
                        lData = DataSourceOracle.PreviewData(DataLoadInfo, Result)
                    Case "postgresql"
                        lData = DataSourcePostgreSQL.PreviewData(DataLoadInfo, Result)
                    Case "sqlserver"
                        lData = DataSourceSQLServer.PreviewData(DataLoadInfo, Result)
                End Select
            End Using

            If lData IsNot Nothing Then
                Dim lColumnNames As New List(Of String)
                For Each lColumn As DataColumn In lData.Columns
                    ' One unnamed column fails the whole preview, and only the error callback is
                    ' sent.
                    If String.IsNullOrEmpty(lColumn.ColumnName) Then
                        Throw New Exception("A column does not have a name.")
                    End If
                    ' Each name is checked against the names collected from earlier columns only,
                    ' so the order of columns matters for duplicates.
                    SqlTools.BuildValidColumnName(lColumn.ColumnName, lColumnNames, True)
                    lColumnNames.Add(lColumn.ColumnName)
                Next
                lPelneliaTable = PelneliaTable.FromDataTable(lData)
            End If
        Catch ex As Exception
            ' Returning here skips the data callback, so a failed read sends only the error
            ' callback.
            SendPreviewError(ex.Message)
            Return
        End Try

        Try
            ' The table is first serialized to a JSON string and then sent as the string field
            ' lData, so the body carries JSON inside JSON. MaxJsonLength is raised past the
            ' serializer's default limit so large previews still fit.
            Dim lSerializer As JavaScriptSerializer = New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
            Dim lData = lSerializer.Serialize(New With {lPelneliaTable})
            WebServiceRequest("DataLoader/PreviewDataCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lData})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of DataPreview.", ex, LogSeverity.Error)
            LogWindowsEvent("GetDataPreview result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
            ' A failed data callback is followed by an error callback, so the server may still
            ' learn that the preview did not arrive.
            SendPreviewError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tells TalvoLio that the preview failed; a failure to send that is only logged.
    ''' </summary>
    Private Sub SendPreviewError(pMessage As String)
        Try
            ' The explicit .Message name makes the JSON key Message rather than pMessage.
            WebServiceRequest("DataLoader/PreviewDataErrorCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, .Message = pMessage})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of DataPreviewError.", ex, LogSeverity.Error)
            LogWindowsEvent("GetDataPreview (error) result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Get the log entries.
    ''' </summary>
    Public Sub GetLogs()
        Dim lMessage = "Unknown error"
        Dim lEntries = New List(Of DataLoaderLogEntry)

        Try
            ' Expects root children that each hold date, name, status and type elements. A missing
            ' element throws mid-loop, and the entries read so far are still sent along with the
            ' error message.
            Dim lDocument = Logging.Client.GetLogFile()

            ' Read from the last element to the first, so the list is sent in the reverse of file
            ' order.
            For Each lEntry In lDocument.Root.Elements().Reverse()
                ' CDate parses with the current culture and yields an unspecified kind, which
                ' DateTimeOffset treats as local. A local 10:00 at +02:00 is therefore sent as
                ' 08:00:00.0000000Z.
                Dim lItem As New DataLoaderLogEntry With {
                    .Date = New DateTimeOffset(CDate(lEntry.Element("date").Value)).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ"),
                    .Name = lEntry.Element("name").Value,
                    .Status = lEntry.Element("status").Value,
                    .Type = lEntry.Element("type").Value
                }
                lEntries.Add(lItem)
            Next

            ' Set only after every element has been read, so a partial list always comes with an
            ' error message.
            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            WebServiceRequest("DataLoader/GetLogCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessage, lEntries})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetLog.", ex, LogSeverity.Error)
            LogWindowsEvent("GetLog result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Get the system log entries.
    ''' </summary>
    Public Sub GetSystemLogs()
        Dim lMessage = "Unknown error"
        Dim lEntries = New List(Of DataLoaderSystemLogEntry)

        Try
            ' A portable install reads its own text log. Other installs read the Windows
            ' Application event log.
            If PortableSettings.IsPortable() Then
                Dim lLines = File.ReadAllLines(PortableSettings.DATALOADER_LOG_FILE_PATH)

                ' Walks the file from the end, so the result holds up to the 300 newest usable
                ' lines, newest first.
                For lIt = lLines.Count - 1 To 0 Step -1
                    If Not String.IsNullOrWhiteSpace(lLines(lIt)) Then
                        ' Splitting on both brackets turns "[t] [WARN] text" into "", "t", " ",
                        ' "WARN", " text". Index 1 is therefore the time and index 3 the level,
                        ' and lines with fewer than four parts are skipped.
                        If lLines(lIt).Split("["c, "]"c).Length >= 4 Then
                            Dim lItem As New DataLoaderSystemLogEntry()
                            lItem.Date = lLines(lIt).Split("["c, "]"c)(1)
                            lItem.Source = "Data Loader"
                            lItem.Level = lLines(lIt).Split("["c, "]"c)(3)
                            ' The message starts two characters after the second ']', which skips
                            ' the bracket and one space. In "[t] [WARN] text" that bracket is at
                            ' 9, so the text starts at 11. Math.Min caps the start at the length
                            ' when a line ends at that bracket, giving an empty message.
                            lItem.Message = lLines(lIt).Substring(Math.Min(lLines(lIt).IndexOf("]", lLines(lIt).IndexOf("]") + 1) + 2, lLines(lIt).Length))
                            lEntries.Add(lItem)
                            If lEntries.Count = 300 Then Exit For
                        End If
                    End If
                Next
            Else
                Dim lLogs = EventLog.GetEventLogs()
                ' First throws if no log is named Application, and that exception becomes the
                ' returned message.
                Dim lApplicationLog As EventLogEntryCollection = lLogs.Where(Function(X) X.LogDisplayName = "Application").First().Entries

                Dim lName = "TalvoLio DataLoader Service"
                Dim lShortName = "DataLoaderService"

                ' A 64-bit process appends " (64-bit)" to the source name and "64" to the short
                ' name used to match runtime entries.
                If Environment.Is64BitProcess Then
                    lName += " (64-bit)"
                    lShortName += "64"
                End If

                ' Indexes from the newest entry down to the oldest.
                For lIt As Integer = lApplicationLog.Count - 1 To 0 Step -1
                    Dim lItem As EventLogEntry = lApplicationLog(lIt)
                    ' ".NET Runtime" entries that name the service are included along with the
                    ' service's own source. Entries from all other sources are skipped and do not
                    ' count toward the limit.
                    If lItem.Source = lName OrElse (lItem.Source = ".NET Runtime" AndAlso lItem.Message.Contains(lShortName)) Then
                        Dim lEntry As New DataLoaderSystemLogEntry

                        lEntry.Date = lItem.TimeGenerated.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
                        lEntry.Source = lItem.Source

                        Select Case lItem.EntryType
                            ' Audit entries are dropped before they are added, so they do not
                            ' count toward the 300.
                            Case EventLogEntryType.SuccessAudit, EventLogEntryType.FailureAudit
                                Continue For
                            Case EventLogEntryType.Error
                                lEntry.Level = "error"
                            Case EventLogEntryType.Information
                                lEntry.Level = "information"
                            Case EventLogEntryType.Warning
                                lEntry.Level = "warning"
                        End Select

                        Try
                            ' Fills {0}-style placeholders from the replacement strings. Text with
                            ' stray braces makes Format throw, and the raw message is kept
                            ' instead.
                            lEntry.Message = String.Format(lItem.Message, lItem.ReplacementStrings)
                        Catch ex As Exception
                            lEntry.Message = lItem.Message
                        End Try

                        lEntries.Add(lEntry)

                        ' Stops at 300 kept entries, or at the first kept entry older than 90
                        ' days. That entry has already been added, so the list can end with one
                        ' entry outside the window.
                        If lEntries.Count = 300 Or DateTimeOffset.Now.Subtract(lItem.TimeGenerated.ToUniversalTime()) > TimeSpan.FromDays(90) Then Exit For
                    End If
                Next
            End If
            lMessage = "Success"
        Catch ex As Exception
            lMessage = ex.Message
            If ex.InnerException IsNot Nothing Then
                lMessage &= " " & ex.InnerException.Message
            End If
        End Try

        Try
            Dim lSerializer As JavaScriptSerializer = New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
            ' The message and entries are packed into one JSON string sent as lMessageRest,
            ' whereas the other log callback sends them as separate fields.
            Dim lMessageRest = lSerializer.Serialize(New With {lMessage, lEntries})
            WebServiceRequest("DataLoader/GetSystemLogCallback", "POST", New With {DataLoadInfo.TalvoLioSessionKey, DataLoadInfo.TalvoLioHubRequestId, lMessageRest})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetSystemLog.", ex, LogSeverity.Error)
            LogWindowsEvent("GetSystemLog result was not sent to TalvoLio.", ex, Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the log of the running task.
    ''' </summary>
    ''' <returns>Log</returns>
    Public Function GetTaskLog() As String
        ' Returns the same text that ReportSuccess and ReportFailure send as Log.
        Return Result.OutputLog.ToString()
    End Function

    ''' <summary>
    ''' Cancel the running refresh.
    ''' </summary>
    Public Sub AbortTask()
        ' Only sets the flag. Nothing in this class interrupts the running load itself.
        _MustAbort = True
    End Sub

    ''' <summary>
    ''' Check whether the process must be canceled.
    ''' </summary>
    Public Function MustAbort() As Boolean
        Return _MustAbort
    End Function

    ''' <summary>
    ''' Logout.
    ''' </summary>
    Private Sub Logout()
        Try
            ' Sends only the session key. Errors go to the server log and are not rethrown.
            WebServiceRequest("Login/LogoutSession", "POST", New With {DataLoadInfo.TalvoLioSessionKey})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred logging out.", ex, LogSeverity.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Initialize data load.
    ''' </summary>
    Public Sub InitializeDataLoad(initializeParameters As InitializeDataLoadParameters)
        ' These three ids always come from DataLoadInfo and overwrite whatever the caller put in
        ' the parameters.
        initializeParameters.DataCloneRecId = DataLoadInfo.DataCloneRecId
        initializeParameters.DataConnectionRecId = DataLoadInfo.DataConnectionRecId
        initializeParameters.JobRecId = DataLoadInfo.JobWorkerTaskRecId

        ' Built directly rather than through CreateWebServiceRequest, but with the same URL base,
        ' compression, proxy and authorization steps.
        Dim lRequest As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/Initialize", "POST", "gzip, deflate")
        Configuration.ApplyProxySettings(lRequest.Base)
        lRequest.SetAuthorization(DataLoadInfo.TalvoLioSessionKey)
        lRequest.SetContentAsJson(initializeParameters)

        Result.OutputLog.NewLine("Sending DataLoad initialization... ")
        Try
            ' The reply is a JSON string, so trimming the quotes turns "T1" with its quotes into
            ' T1. A result that differs from the expected name fails initialization.
            DataLoadTable = lRequest.GetResponseAsText().Trim(""""c)
            If DataLoadTable <> DataLoadInfo.DataLoadTable Then Throw New TalvoLioException("DataLoadTable name does not match.", Enums.ErrorCodes.DataLoader.InitializationFailed)
            ' Write appends OK to the line started above, without a line break.
            Result.OutputLog.Write("OK")
        Catch ex As Exception When TypeOf ex IsNot TalvoLioException
            Throw New TalvoLioException(Enums.ErrorCodes.DataLoader.InitializationFailed, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delete the current data load.
    ''' </summary>
    Private Sub DeleteDataImport()
        Try
            ' Needs DataLoadTable for its path. Errors propagate to the caller.
            WebServiceRequest("DataLoader/" & DataLoadTable & "/Kill", "DELETE", Nothing)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Report a success to the server.
    ''' </summary>
    Private Sub ReportSuccess()
        Try
            ' The table name goes in the URL here, while ReportFailure posts to a fixed path and
            ' carries DataLoadTable in the body.
            WebServiceRequest("DataLoader/" & DataLoadTable & "/ReportSuccess", "POST", New With {DataLoadInfo.JobWorkerTaskRecId, .Log = Result.OutputLog.ToString(), DataLoadInfo.ProcessMode})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred reporting the success of the DataLoader process.", ex, LogSeverity.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Report a failure to the server.
    ''' </summary>
    Private Sub ReportFailure()
        Try
            ' Sends the exit code and the full log text, including the lines written in LoadData's
            ' Catch.
            WebServiceRequest("DataLoader/ReportFailure", "POST", New With {DataLoadInfo.JobWorkerTaskRecId, .Log = Result.OutputLog.ToString(), Result.ExitCode, DataLoadTable})
        Catch ex As Exception
            Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred reporting the failure of the DataLoader process.", ex, LogSeverity.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Initialize a webservice call.
    ''' </summary>
    Private Function CreateWebServiceRequest(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing) As AdvancedHttpWebRequest
        ' The relative path is joined with a slash, so "Common/UTC" becomes RegionWsUrl +
        ' "/Common/UTC". Gzip and deflate are offered for the response.
        Dim lRequest As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/" & pRelativePath, pMethod, "gzip, deflate")
        Configuration.ApplyProxySettings(lRequest.Base)
        lRequest.SetAuthorization(DataLoadInfo.TalvoLioSessionKey)

        ' Nothing means no body, and ContentLength is set to 0 instead. DeleteDataImport's DELETE
        ' takes this path.
        If pContent IsNot Nothing Then
            Dim lSerializer As JavaScriptSerializer = New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
            ' Anonymous objects serialize with their inferred property names as JSON keys, so
            ' payload shapes are set by the callers' variable names.
            lRequest.SetContent("application/json", lSerializer.Serialize(pContent))
        Else
            lRequest.Base.ContentLength = 0
        End If

        Return lRequest
    End Function

    ''' <summary>
    ''' Execute a web service request.
    ''' </summary>
    ''' <typeparam name="T">Type of response.</typeparam>
    ''' <param name="pRelativePath">Relative webservice address.</param>
    ''' <param name="pMethod">Webrequest method.</param>
    ''' <param name="pContent">Content to send to webservice.</param>
    ''' <returns>Response from webservice in object of type T.</returns>
    Private Function WebServiceRequest(Of T)(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing) As T
        Dim lRequest = CreateWebServiceRequest(pRelativePath, pMethod, pContent)
        ' Converting the response into T is left to GetResponseAs. The constructor uses this
        ' overload with DateTime.
        Return lRequest.GetResponseAs(Of T)()
    End Function

    ''' <summary>
    ''' Execute a web service request.
    ''' </summary>
    ''' <param name="pRelativePath">Relative webservice address.</param>
    ''' <param name="pMethod">Webrequest method.</param>
    ''' <param name="pContent">Content to send to webservice.</param>
    Private Sub WebServiceRequest(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing)
        Dim lRequest = CreateWebServiceRequest(pRelativePath, pMethod, pContent)
        ' Any reply body is ignored. Errors reach the caller, and every caller in this class wraps
        ' the call in Try.
        lRequest.Send()
    End Sub

End Class

End Namespace
