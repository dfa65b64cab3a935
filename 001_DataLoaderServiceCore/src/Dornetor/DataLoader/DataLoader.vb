' Runs one data-transfer job, or one metadata request, against a configured data source and
' reports the outcome to a remote web service. LoadData picks a source-specific loader by
' DataConnectionType. Rows reach SendDataAsync, usually through LoadDataFromDataReader, and
' SendDataAsync uploads each batch on a background worker, with at most DataLoadParallelism
' workers at a time. It refuses to run until InitializeDataLoad has stored the upload table name.
' LoadData then waits for all workers with WaitUntilFinished, maps any failure to an exit code,
' reports success or failure and logs the session out. The other public Get* and Test* methods
' each run one probe under the same impersonation and post the result to a matching callback
' endpoint; a failed post is logged, not thrown.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Xml.Linq
Imports System.Collections
Imports Dornetor.Enums
Imports Dornetor.Exceptions
Imports Dornetor.WebRequests
Imports System.Data
Imports System.Diagnostics
Imports System.Net
Imports System.IO
Imports System.Security

Namespace Dornetor.DataLoader

    ''' <summary>
    ''' One instance serves one job. Upload workers share its table name, counters, wait handles and
    ''' first error, so an instance is not reused across jobs.
    ''' </summary>
    Public Class DataLoader

        ''' <summary>
        ''' Connection settings, credentials, session key and request identifiers for every call
        ''' made by this class.
        ''' </summary>
        Public DataLoadInfo As DataLoadInfo

        ''' <summary>
        ''' Collects the exit code and the output log that are sent back in ReportSuccess or
        ''' ReportFailure and returned by LoadData.
        ''' </summary>
        Public Result As New DataLoaderResult

        ''' <summary>
        ''' Stays Nothing until InitializeDataLoad succeeds. SendDataAsync refuses to run while it
        ''' is Nothing, and LoadData uses it to choose between the two failure codes of each
        ''' connection type.
        ''' </summary>
        Public DataLoadTable As String

        ''' <summary>
        ''' Set by AbortTask from another thread and polled by MustAbort between upload batches.
        ''' </summary>
        Private _MustAbort As Boolean

        Private _UniqueKey As String

        ''' <summary>
        ''' Holds the first upload failure seen by a worker, through its backing field _Error.
        ''' SendDataAsync and WaitUntilFinished rethrow it, which stops further batches and fails
        ''' the job.
        ''' </summary>
        Public Property [Error] As Exception

        Public ReadOnly Property UniqueKey As String
            Get
                ' Generated lazily on first read and then kept, so later reads on the same
                ' instance return the same GUID string.
                If String.IsNullOrEmpty(_UniqueKey) Then _UniqueKey = Guid.NewGuid.ToString()
                Return _UniqueKey
            End Get
        End Property

        ''' <summary>
        ''' Only stores settings and measures clock skew; nothing is loaded until LoadData runs.
        ''' </summary>
        Public Sub New(dataLoadInfo As DataLoadInfo)
            Me.DataLoadInfo = dataLoadInfo
            ' Caps how many upload workers may run at once; CanStartNewThread compares the live
            ' worker count against it.
            _MaxParallelism = dataLoadInfo.DataLoadParallelism

            Try
                ' The server's current UTC time, parsed as a Date by the generic WebServiceRequest
                ' overload.
                Dim serverTime As Date = WebServiceRequest(Of Date)("Common/UTC", "GET")
                ' Offset is server minus local UTC. For example, a server at 12:00:05 and a local
                ' clock at 12:00:00 give +5 s, which the log applies to its timestamps.
                Result.OutputLog.TimeOffset = serverTime.Subtract(Date.UtcNow)
            Catch ex As Exception
                ' Skew detection is best-effort; the job continues with a zero offset when the
                ' call fails.
                Result.OutputLog.NewLine("Unable to synchronize time with server", FormattingOptions.Bold, True, False, False)
            End Try
        End Sub

#Region " LoadData "

        ''' <summary>
        ''' Auto-reset signal raised after every worker completes; it wakes a producer blocked in
        ''' SendDataAsync waiting for a free slot.
        ''' </summary>
        Private _ARE As AutoResetEvent

        ''' <summary>
        ''' Manual-reset signal raised when the worker count drops to zero; WaitUntilFinished blocks
        ''' on it.
        ''' </summary>
        Private _MRE As ManualResetEvent

        ''' <summary>
        ''' Copied from DataLoadParallelism in the constructor.
        ''' </summary>
        Private _MaxParallelism As Long

        ''' <summary>
        ''' Running total of rows uploaded successfully, updated atomically by the workers.
        ''' </summary>
        Public ReadOnly Property RowsLoaded As Long
            Get
                Return _RowsLoaded
            End Get
        End Property

        ''' <summary>
        ''' Always ends by reporting success or failure and logging out, whatever happened. A
        ''' connection type with no matching case loads nothing and is reported as a success with
        ''' exit code 0.
        ''' </summary>
        Public Function LoadData() As DataLoaderResult
            ' Fresh handles for each run, so no signal left over from an earlier run can release a
            ' wait early.
            _ARE = New AutoResetEvent(False)
            _MRE = New ManualResetEvent(False)

            Try
                Dim sw = Stopwatch.StartNew
                ' The impersonation scope covers only the source-specific reading. Workers still
                ' uploading after the Using block ends are not covered by it.
                Using DataLoadInfo.GetImpersonator
                    ' The source-specific loader reads the data and hands rows to SendDataAsync;
                    ' this class only dispatches on the type string.
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access" : DataSourceAccess.LoadData(Me)
                        Case "cassandra" : DataSourceCassandra.LoadData(Me)
                        Case "sqlserver", "azuresynapse1" : DataSourceSQLServer.LoadData(Me)
                        Case "mysql" : DataSourceMySql.LoadData(Me)
                        Case "postgresql" : DataSourcePostgreSQL.LoadData(Me)
                        Case "oracle" : DataSourceOracle.LoadData(Me)
                        Case "ldap" : DataSourceLDAP.LoadData(Me)
                        Case "mongodbshell", "mongodbshellatlas1" : DataSourceMongoDBShell.LoadData(Me)
                        Case "odbc" : DataSourceOdbc.LoadData(Me)
                        Case "amazonredshift" : DataSourceAmazonRedShift.LoadData(Me)
                    End Select
                End Using

                ' Reading can finish while batches are still uploading. This blocks until the last
                ' worker completes and rethrows any stored upload error into the Catch below.
                WaitUntilFinished()

                ' Reached only when reading and every upload succeeded; the elapsed time covers
                ' both.
                Result.OutputLog.NewLine($"Data transfer process completed ({LogBuilder.FormatTimeSpan(sw.Elapsed)}).", FormattingOptions.None, True, False, False)
            Catch e As Exception
                ' Upload batches already started are allowed to finish before the failure is
                ' reported.
                Try
                    ' Its own Try is needed because WaitUntilFinished rethrows the stored upload
                    ' error. Swallowing it here keeps e as the failure that gets reported.
                    WaitUntilFinished()
                Catch
                End Try

                ' Unwraps exactly one level, so the code and message come from the real cause
                ' rather than from the wrapper added by tasks or reflection.
                If e.InnerException IsNot Nothing AndAlso
                        (TypeOf e Is AggregateException OrElse TypeOf e Is TargetInvocationException) Then
                    e = e.InnerException
                End If

                ' Exit code chosen by precedence: the code carried by the exception, then a
                ' numeric message, then abort (4), then a per-source default.
                Dim ie As DornetorException = TryCast(e, DornetorException)
                Dim parsedCode As Integer
                If ie IsNot Nothing Then
                    Result.ExitCode = ie.ErrorCode
                    Result.OutputLog.NewLine(e.Message, FormattingOptions.Bold, True, False, False)
                ElseIf Integer.TryParse(e.Message, parsedCode) AndAlso parsedCode <> 0 Then
                    Result.ExitCode = parsedCode
                    Result.OutputLog.NewLine(ErrorCodes.GetMessage(Result.ExitCode), FormattingOptions.Bold, True, False, False)
                ElseIf _MustAbort Then
                    Result.ExitCode = 4
                    Result.OutputLog.NewLine(ErrorCodes.GetMessage(Result.ExitCode), FormattingOptions.Bold, True, False, False)

                Else
                    ' A code set earlier, such as 101 from InitializeDataLoad, is kept. Each type
                    ' has a pair: the first value when the failure came before InitializeDataLoad
                    ' stored the table name, the second after. For example, mysql gives 107 before
                    ' and 108 after.
                    If Result.ExitCode = 0 Then
                        Select Case DataLoadInfo.DataConnectionType
                            Case "access" : Result.ExitCode = If(DataLoadTable Is Nothing, 103, 104)
                            Case "cassandra" : Result.ExitCode = If(DataLoadTable Is Nothing, 125, 126)
                            Case "ldap" : Result.ExitCode = If(DataLoadTable Is Nothing, 105, 106)
                            Case "mysql" : Result.ExitCode = If(DataLoadTable Is Nothing, 107, 108)
                            Case "odbc" : Result.ExitCode = If(DataLoadTable Is Nothing, 109, 110)
                            Case "oracle" : Result.ExitCode = If(DataLoadTable Is Nothing, 111, 112)
                            Case "sqlserver", "azuresynapse1" : Result.ExitCode = If(DataLoadTable Is Nothing, 113, 114)
                            Case "postgresql" : Result.ExitCode = If(DataLoadTable Is Nothing, 123, 124)
                            Case "mongodb", "mongodbshell", "mongodbshellatlas1" : Result.ExitCode = If(DataLoadTable Is Nothing, 119, 120)
                            Case "amazonredshift" : Result.ExitCode = If(DataLoadTable Is Nothing, 130, 131)
                            Case Else : Result.ExitCode = 1
                        End Select
                    End If

                    ' Unclassified failures also log the stack trace and the inner message to help
                    ' diagnosis.
                    Result.OutputLog.NewLine(e.Message, FormattingOptions.Bold, True, False, False)
                    Result.OutputLog.NewLine(e.StackTrace, FormattingOptions.Italic, True, False, False)
                    If e.InnerException IsNot Nothing Then Result.OutputLog.NewLine(e.InnerException.Message, FormattingOptions.Bold, True, False, False)
                End If
            End Try

            ' A nonzero code from any of the branches above selects the failure report, which also
            ' carries the table name, possibly Nothing.
            If Result.ExitCode = 0 Then
                ReportSuccess()
            Else
                ReportFailure()
            End If

            ' Ends the session on both paths; a failure to log out is only logged.
            Logout()

            Return Result
        End Function

        ''' <summary>
        ''' Turns reader rows into object arrays and uploads them in batches of UploadBatchSize. The
        ''' last partial batch is sent after the loop, and nothing is sent for an empty reader.
        ''' </summary>
        Public Sub LoadDataFromDataReader(reader As IDataReader, command As IDbCommand)
            ' 1-based sequence number written into slot 0 of each row.
            Dim i As Long = 1
            Dim rows As List(Of Object) = Nothing
            Dim row() As Object
            Do While reader.Read
                ' ReDim bounds are inclusive, so FieldCount + 1 slots exist. With 3 fields the row
                ' has slots 0..3: slot 0 holds the sequence number and the fields go to slots
                ' 1..3.
                ReDim row(reader.FieldCount)
                row(0) = i
                i += 1

                For fieldIndex As Integer = 0 To reader.FieldCount - 1
                    Try
                        ' Only ODBC readers whose column type is datetimeoffset take the fallback;
                        ' every other read error propagates unchanged.
                        row(fieldIndex + 1) = reader(fieldIndex)
                    Catch ex As Exception When TypeOf reader Is OdbcDataReader AndAlso
                            reader.GetDataTypeName(fieldIndex) = "datetimeoffset"

                        ' Retry the value as a DateTime. If that also fails, a null column becomes
                        ' Nothing and any other value rethrows the retry's exception.
                        Try
                            row(fieldIndex + 1) = reader.GetDateTime(fieldIndex)
                        Catch e2 As Exception
                            If reader.IsDBNull(fieldIndex) Then
                                row(fieldIndex + 1) = Nothing
                            Else
                                Throw
                            End If
                        End Try
                    End Try
                Next

                ' A fresh list for each batch rather than Clear, because the previous list is
                ' still being read by the worker that uploads it.
                If rows Is Nothing Then rows = New List(Of Object)

                rows.Add(row)

                ' Equality is tested right after each Add, so a batch holds exactly
                ' UploadBatchSize rows. With a size of 1000, rows 1-1000 form the first batch and
                ' 1001-2000 the second.
                If rows.Count = DataLoadInfo.UploadBatchSize Then
                    ' Abort is honoured only at batch boundaries. The command is cancelled so the
                    ' source stops producing, and code 4 is raised through LoadData's Catch.
                    If MustAbort() Then
                        command.Cancel()
                        Throw New DornetorException(4, Nothing)
                    End If

                    ' May block here until an upload slot frees up, which throttles reading to the
                    ' upload speed.
                    SendDataAsync(rows, False)

                    ' Releases the list to the worker; the next row starts a new one.
                    rows = Nothing
                End If
            Loop

            ' Sends the remainder. For example, 2500 rows with a batch size of 1000 end with a
            ' batch of 500.
            If rows IsNot Nothing Then
                SendDataAsync(rows, False)
            End If
        End Sub

#End Region

#Region " Parallelism "

        ''' <summary>
        ''' Serializes the wait-then-increment step so two producers cannot both claim the last free
        ''' slot.
        ''' </summary>
        Private _SyncLock As New Object

        ''' <summary>
        ''' Number of upload workers started but not yet completed.
        ''' </summary>
        Private _ThreadCount As Long

        Private _RowsLoaded As Long

        ''' <summary>
        ''' Starts one background upload of the given rows after waiting for a free slot. The caller
        ''' must not modify rows afterwards, because the worker reads the list later.
        ''' </summary>
        Public Sub SendDataAsync(rows As ICollection, Optional json As Boolean = False)
            ' Precondition: InitializeDataLoad must have succeeded, since the upload target is the
            ' table name it stored.
            If DataLoadTable Is Nothing Then Throw New DornetorException("The DataLoad has not been initialized.", Nothing)
            ' Fails fast on an earlier upload error so no further batches are queued.
            If _Error IsNot Nothing Then Throw _Error

            SyncLock _SyncLock
                ' Waits for a completion signal, then re-checks, because a signal only means some
                ' worker finished.
                Do While Not CanStartNewThread()
                    _ARE.WaitOne()
                    _ARE.Reset()
                Loop
                ' The slot is claimed before the worker starts, so the count already includes it
                ' when the next caller checks.
                Interlocked.Increment(_ThreadCount)
            End SyncLock

            ' Each batch gets its own worker; the lambdas capture rows, so each worker uploads
            ' only its own batch.
            Dim bw As New BackgroundWorker
            AddHandler bw.DoWork, Sub()
                                      Try
                                          Dim sw = Stopwatch.StartNew

                                          ' Rows are serialized to bytes and written to the
                                          ' current table under the session key. The json flag is
                                          ' passed through unchanged.
                                          DataHelper.WriteDataToWebService(DataHelper.SerializeToByteArray(rows), DataLoadTable,
                                                                           DataLoadInfo.TalvoLioSessionKey, Result, json)

                                          ' Counted only after a successful write, so RowsLoaded
                                          ' excludes failed batches.
                                          Interlocked.Add(_RowsLoaded, rows.Count)

                                          Result.OutputLog.NewLine($"Sent {rows.Count} rows for a total of {Interlocked.Read(_RowsLoaded)} rows ({LogBuilder.FormatTimeSpan(sw.Elapsed)})",
                                                                   FormattingOptions.None, True, False, False)
                                      Catch ex As Exception
                                          ' Errors are stored instead of thrown, so the producer
                                          ' sees them on its next SendDataAsync call or in
                                          ' WaitUntilFinished.
                                          _Error = ex
                                      End Try
                                  End Sub
            ' Runs after DoWork has ended, whether it succeeded or not. Releasing the slot here
            ' keeps the worker count accurate.
            AddHandler bw.RunWorkerCompleted, Sub(sender As Object, e As RunWorkerCompletedEventArgs)
                                                  Try
                                                      If e.Error IsNot Nothing Then [Error] = e.Error
                                                      ' The worker that brings the count to zero releases
                                                      ' WaitUntilFinished.
                                                      If Interlocked.Decrement(_ThreadCount) = 0 Then _MRE.Set()
                                                      ' Wakes a producer waiting in SendDataAsync for a
                                                      ' slot.
                                                      _ARE.Set()
                                                  Catch ex As Exception
                                                      _Error = ex
                                                  End Try
                                              End Sub
            ' Returns at once; the upload runs on another thread.
            bw.RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' True while fewer than _MaxParallelism workers are running; with a cap of 4 and 4 workers
        ''' running it returns False.
        ''' </summary>
        Public Function CanStartNewThread() As Boolean
            Return Interlocked.Read(_ThreadCount) < _MaxParallelism
        End Function

        ''' <summary>
        ''' Blocks until every started worker has completed, then surfaces the first upload error,
        ''' if any.
        ''' </summary>
        Public Sub WaitUntilFinished()
            ' Clears any earlier zero-count signal before checking, so only a later completion can
            ' release the wait.
            _MRE.Reset()
            ' With no workers running, no signal would ever come, so the wait is skipped.
            If Interlocked.Read(_ThreadCount) > 0 Then
                _MRE.WaitOne()
            End If

            ' Callers rely on this throw to fail the job when an upload failed even though reading
            ' succeeded.
            If [Error] IsNot Nothing Then Throw [Error]
        End Sub

#End Region

#Region " TestConnection "

        ''' <summary>
        ''' Runs the source's connection test and posts a one-string result: "Success" or the
        ''' cleaned error text. An unmatched type reports "Success".
        ''' </summary>
        Public Sub TestConnection()
            ' Replaced on both paths below; this value is never posted.
            Dim error_message As String = "Unknown error"

            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access" : DataSourceAccess.TestConnection(DataLoadInfo)
                        Case "cassandra" : DataSourceCassandra.TestConnection(DataLoadInfo)
                        Case "sqlserver", "azuresynapse1" : DataSourceSQLServer.TestConnection(DataLoadInfo)
                        Case "mysql" : DataSourceMySql.TestConnection(DataLoadInfo)
                        Case "postgresql" : DataSourcePostgreSQL.TestConnection(DataLoadInfo)
                        Case "oracle" : DataSourceOracle.TestConnection(DataLoadInfo)
                        Case "ldap" : DataSourceLDAP.TestConnection(DataLoadInfo)
                        Case "mongodbshell", "mongodbshellatlas1" : DataSourceMongoDBShell.TestConnection(DataLoadInfo)
                        Case "odbc" : DataSourceOdbc.TestConnection(DataLoadInfo)
                        Case "amazonredshift" : DataSourceAmazonRedShift.TestConnection(DataLoadInfo)
                    End Select
                End Using
                error_message = "Success"
            Catch e As Exception
                error_message = e.Message
                ' The inner message is appended because drivers often put the useful detail there.
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message

                ' Drops blank and repeated lines. For example, "Login failed.\r\nLogin failed."
                ' becomes "Login failed." A single-line message is left untouched.
                Dim parts = error_message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Count > 1 Then
                    error_message = String.Join(Environment.NewLine, parts.Distinct())
                End If
            End Try

            ' Posted whether the test passed or failed; the request id pairs the answer with the
            ' pending request.
            Try
                'Web service call
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message}
                WebServiceRequest("DataLoader/TestDataConnectionCallback", "POST", data)
            Catch e As Exception
                ' The result cannot be delivered, so it is recorded in both the server log and the
                ' Windows event log instead of being thrown.
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of test connection.", e, 3)
                Core.LogWindowsEvent("TestConnection result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Streams test progress as a series of callbacks: WAITING before the source test, then
        ''' SUCCESS and INFO after it, and always END last. A failure sends ERROR with the cleaned
        ''' message before END.
        ''' </summary>
        Public Sub TestConnectionDetailed()
            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access"
                            ' The message argument is a resource key for the receiver to look up;
                            ' the optional list carries extra text shown with the step.
                            SendTestConnectionLog("WAITING", "OpeningConnection")
                            DataSourceAccess.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "OpeningConnectionSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "amazonredshift"
                            ' The list holds the command text that is sent along with the waiting
                            ' step.
                            SendTestConnectionLog("WAITING", "ExecutingCommand", New List(Of String) From {"Select 1"})
                            DataSourceAmazonRedShift.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "ExecutingCommandSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "cassandra"
                            SendTestConnectionLog("WAITING", "GettingListOfTables")
                            DataSourceCassandra.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "GettingListOfTablesSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "ldap"
                            SendTestConnectionLog("WAITING", "FindFirstEntry")
                            DataSourceLDAP.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "FindFirstEntrySuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "mongodbshell", "mongodbshellatlas1"
                            SendTestConnectionLog("WAITING", "ExecutingCommand", New List(Of String) From {"1"})
                            DataSourceMongoDBShell.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "ExecutingCommandSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")

                        Case "mysql"
                            SendTestConnectionLog("WAITING", "ExecutingCommand", New List(Of String) From {"Select 1"})
                            DataSourceMySql.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "ExecutingCommandSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "odbc"
                            SendTestConnectionLog("WAITING", "OpeningConnection")
                            DataSourceOdbc.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "OpeningConnectionSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "oracle"
                            SendTestConnectionLog("WAITING", "OpeningConnection")
                            DataSourceOracle.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "OpeningConnectionSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "postgresql"
                            SendTestConnectionLog("WAITING", "ExecutingCommand", New List(Of String) From {"Select 1"})
                            DataSourcePostgreSQL.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "ExecutingCommandSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                        Case "sqlserver", "azuresynapse1"
                            SendTestConnectionLog("WAITING", "ExecutingCommand", New List(Of String) From {"Select 1"})
                            DataSourceSQLServer.TestConnection(DataLoadInfo)
                            SendTestConnectionLog("SUCCESS", "ExecutingCommandSuccess")
                            SendTestConnectionLog("INFO", "ConnectionValid")
                    End Select
                End Using
                ' An unmatched connection type sends END alone.
                SendTestConnectionLog("END")

            Catch e As Exception
                ' Same message cleanup as TestConnection: the inner message is appended, then
                ' blank and repeated lines are removed.
                Dim error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message

                Dim parts = error_message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Count > 1 Then
                    error_message = String.Join(Environment.NewLine, parts.Distinct())
                End If
                ' SendTestConnectionLog never throws, so END is still sent even when this post
                ' fails.
                SendTestConnectionLog("ERROR", error_message)
                SendTestConnectionLog("END")

            End Try
        End Sub
#End Region

#Region " GetServers "

        ''' <summary>
        ''' Lists servers for the SQL Server types only. Any other type posts an empty list with
        ''' "Success", which is also the starting message here.
        ''' </summary>
        Public Sub GetServers()
            Dim error_message = "Success"

            Dim desc As New List(Of String)
            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "sqlserver", "azuresynapse1"
                            ' The list is replaced only on success; a failure posts the empty list
                            ' with the error text.
                            desc = DataSourceSQLServer.GetServers(DataLoadInfo)
                    End Select
                End Using
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .Servers = desc}
                WebServiceRequest("DataLoader/GetServersCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetServers.", e, 3)
                Core.LogWindowsEvent("GetServers result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetDatabases "

        ''' <summary>
        ''' Lists databases for the supported types and posts them to the callback. Oracle reports
        ''' services in the same Databases field.
        ''' </summary>
        Public Sub GetDatabases()
            Dim error_message As String = "Unknown error"
            Dim desc As New List(Of String)

            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "sqlserver", "azuresynapse1"
                            desc = DataSourceSQLServer.GetDatabases(DataLoadInfo)
                        Case "amazonredshift"
                            desc = DataSourceAmazonRedShift.GetDatabases(DataLoadInfo)
                        Case "oracle"
                            ' Oracle has no database list here; service names are returned
                            ' instead.
                            desc = DataSourceOracle.GetServices(DataLoadInfo)
                        Case "mysql"
                            desc = DataSourceMySql.GetDatabases(DataLoadInfo)
                        Case "postgresql"
                            desc = DataSourcePostgreSQL.GetDatabases(DataLoadInfo)
                        Case "mongodbshell", "mongodbshellatlas1"
                            desc = DataSourceMongoDBShell.GetDatabases(DataLoadInfo)
                    End Select
                End Using
                error_message = "Success"
            Catch e As DornetorException
                ' Messages from the data-source layer are posted alone, without the inner
                ' exception text that other errors get.
                error_message = e.Message
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .Databases = desc}
                WebServiceRequest("DataLoader/GetDatabasesCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetDatabases.", e, 3)
                Core.LogWindowsEvent("GetDatabases result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetOdbcDataSources "

        ''' <summary>
        ''' Lists ODBC data source names, with no dependence on the connection type, under the job's
        ''' impersonation.
        ''' </summary>
        Public Sub GetOdbcDataSources()
            Dim error_message As String
            Dim dsnList = New List(Of String)
            Try
                Using DataLoadInfo.GetImpersonator()
                    ' Runs under impersonation, so the names returned are the ones visible to the
                    ' impersonated account.
                    dsnList = DataSourceOdbc.GetDataSourcesName(DataLoadInfo)
                End Using
                error_message = "Success"
            Catch e As DornetorException
                error_message = e.Message
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .DataSources = dsnList}
                WebServiceRequest("DataLoader/GetOdbcDataSourcesCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetOdbcDataSources.", e, 3)
                Core.LogWindowsEvent("GetOdbcDataSources result was not sent to the platform.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetTables "

        ''' <summary>
        ''' Posts the table list of the configured source; an unmatched type posts an empty list
        ''' with "Success".
        ''' </summary>
        Public Sub GetTables()
            Dim error_message As String = "Unknown error"
            Dim desc As New List(Of String)

            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access"
                            desc = DataSourceAccess.GetTables(DataLoadInfo)
                        Case "amazonredshift"
                            desc = DataSourceAmazonRedShift.GetTables(DataLoadInfo)
                        Case "cassandra"
                            desc = DataSourceCassandra.GetTables(DataLoadInfo)
                        Case "sqlserver", "azuresynapse1"
                            desc = DataSourceSQLServer.GetTables(DataLoadInfo)
                        Case "oracle"
                            desc = DataSourceOracle.GetTables(DataLoadInfo)
                        Case "mysql"
                            desc = DataSourceMySql.GetTables(DataLoadInfo)
                        Case "mongodbshell", "mongodbshellatlas1"
                            desc = DataSourceMongoDBShell.GetTables(DataLoadInfo)
                        Case "odbc"
                            desc = DataSourceOdbc.GetTables(DataLoadInfo)
                        Case "postgresql"
                            desc = DataSourcePostgreSQL.GetTables(DataLoadInfo)
                    End Select
                End Using
                ' Only reached when the probe finished; the data-source messages in the Catch
                ' below are posted without inner text.
                error_message = "Success"
            Catch e As DornetorException
                error_message = e.Message
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .Tables = desc}
                WebServiceRequest("DataLoader/GetTablesCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetTables.", e, 3)
                Core.LogWindowsEvent("GetTables result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetTableColumns "

        ''' <summary>
        ''' Posts column descriptions for the configured table as DataTableColumnInfo objects; an
        ''' unmatched type posts an empty list with "Success".
        ''' </summary>
        Public Sub GetTableColumns()
            Dim error_message As String = "Unknown error"
            Dim desc As New List(Of DataTableColumnInfo)

            Try
                Using DataLoadInfo.GetImpersonator
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access"
                            desc = DataSourceAccess.GetTableColumns(DataLoadInfo)
                        Case "amazonredshift"
                            desc = DataSourceAmazonRedShift.GetTableColumns(DataLoadInfo)
                        Case "cassandra"
                            desc = DataSourceCassandra.GetTableColumns(DataLoadInfo)
                        Case "sqlserver", "azuresynapse1"
                            desc = DataSourceSQLServer.GetTableColumns(DataLoadInfo)
                        Case "oracle"
                            desc = DataSourceOracle.GetTableColumns(DataLoadInfo)
                        Case "mysql"
                            desc = DataSourceMySql.GetTableColumns(DataLoadInfo)
                        Case "mongodbshell", "mongodbshellatlas1"
                            desc = DataSourceMongoDBShell.GetTableColumns(DataLoadInfo)
                        Case "odbc"
                            desc = DataSourceOdbc.GetTableColumns(DataLoadInfo)
                        Case "postgresql"
                            desc = DataSourcePostgreSQL.GetTableColumns(DataLoadInfo)
                    End Select
                End Using
                error_message = "Success"
            Catch e As DornetorException
                error_message = e.Message
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .Columns = desc}
                WebServiceRequest("DataLoader/GetTableColumnsCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetTableColumns.", e, 3)
                Core.LogWindowsEvent("GetTableColumns result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetRowCount "

        ''' <summary>
        ''' Counts rows only for MySQL, Oracle, PostgreSQL and the SQL Server types; any other type
        ''' posts the NotImplementedException message with a count of 0.
        ''' </summary>
        Public Sub GetRowCount()
            ' Defaults to 0, which is the value posted when counting fails.
            Dim row_count As Long
            Dim error_message As String = "Unknown error"

            Try
                Using DataLoadInfo.GetImpersonator()
                    Select Case DataLoadInfo.DataConnectionType
                        Case "mysql"
                            row_count = MySqlHelper.GetRowCount(DataLoadInfo)
                        Case "oracle"
                            row_count = OracleHelper.GetRowCount(DataLoadInfo)
                        Case "postgresql"
                            row_count = PostgreSqlHelper.GetRowCount(DataLoadInfo, False)
                        Case "sqlserver", "azuresynapse1"
                            row_count = SqlServerHelper.GetRowCount(DataLoadInfo)
                        ' Unsupported types are reported as an error, not as an empty success.
                        Case Else : Throw New NotImplementedException
                    End Select
                End Using
                error_message = "Success"
            Catch e As DornetorException
                error_message = e.Message
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .RowCount = row_count}
                WebServiceRequest("DataLoader/GetRowCountCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetRowCount.", e, 3)
                Core.LogWindowsEvent("GetRowCount result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetDataPreview "

        ''' <summary>
        ''' Fetches a data sample and posts it as JSON. Any failure, including an unnamed column,
        ''' goes to the separate error callback instead of the result callback.
        ''' </summary>
        Public Sub GetDataPreview()
            ' For the shell-based types this holds the raw script result; for the others it holds
            ' the converted table.
            Dim data As Object = Nothing
            Try
                Dim dt As DataTable = Nothing
                'Get data
                Using DataLoadInfo.GetImpersonator()
                    Select Case DataLoadInfo.DataConnectionType
                        Case "access"
                            dt = DataSourceAccess.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "amazonredshift"
                            dt = DataSourceAmazonRedShift.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "cassandra"
                            dt = DataSourceCassandra.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "ldap"
                            dt = DataSourceLDAP.PreviewData(DataLoadInfo)
                        Case "mongodbshell", "mongodbshellatlas1"
                            ' Shell scripts return their result directly, so dt stays Nothing and
                            ' the table conversion below is skipped.
                            data = MongoDBShellHelper.ExecuteScript(DataLoadInfo.Query, DataLoadInfo, Nothing, Nothing, Nothing)
                        Case "mysql"
                            dt = DataSourceMySql.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "odbc"
                            dt = DataSourceOdbc.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "oracle"
                            dt = DataSourceOracle.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "postgresql"
                            dt = DataSourcePostgreSQL.PreviewData(DataLoadInfo, Result.OutputLog)
                        Case "sqlserver", "azuresynapse1"
                            dt = DataSourceSQLServer.PreviewData(DataLoadInfo, Result.OutputLog)
                    End Select
                End Using
                ' A DataTable is required to have a name on every column. Each name is passed to
                ' BuildValidColumnName with the names seen before it, and that list grows by one
                ' per column.
                If dt IsNot Nothing Then
                    Dim colNames As New List(Of String)
                    For Each col As DataColumn In dt.Columns
                        If String.IsNullOrEmpty(col.ColumnName) Then Throw New DornetorException("A column does not have a name.", Nothing)
                        SqlTools.BuildValidColumnName(col.ColumnName, colNames, True)
                        colNames.Add(col.ColumnName)
                    Next
                    ' The converted table replaces data and becomes the Value of the posted JSON.
                    data = PelneliaTable.FromDataTable(dt, False, False)
                End If
            Catch ex As Exception
                ' Read failures end here, so the result callback is never called for them.
                SendPreviewError(ex.Message)
                Return
            End Try

            Try
                ' Lifts the serializer's default length limit so large previews can be serialized.
                Dim ser As New JavaScriptSerializer : ser.MaxJsonLength = Integer.MaxValue
                ' The sample is wrapped as {"Value": ...} and sent as a JSON string in the Result
                ' field.
                Dim json = ser.Serialize(New With {.Value = data})
                WebServiceRequest("DataLoader/PreviewDataCallback", "POST", New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                                                                 .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                                                                 .Result = json})
            Catch ex As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of DataPreview.", ex, 3)
                Core.LogWindowsEvent("GetDataPreview result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
                ' After logging, also tries the error callback, so the requester learns that the
                ' preview failed.
                SendPreviewError(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Tells TalvoLio that the preview failed; a failure to send that is only logged.
        ''' </summary>
        Private Sub SendPreviewError(message As String)
            Try
                WebServiceRequest("DataLoader/PreviewDataErrorCallback", "POST", New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                                                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                                                                     .Result = message})
            Catch ex As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of DataPreviewError.", ex, 3)
                Core.LogWindowsEvent("GetDataPreview (error) result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetLogs "

        ''' <summary>
        ''' Reads the client-side job log and posts its entries newest first. Each date is
        ''' normalized to UTC text with seven fractional digits and a trailing Z.
        ''' </summary>
        Public Sub GetLogs()
            Dim error_message As String = "Unknown error"
            Dim desc As New List(Of DataLoaderLogEntry)
            Dim logs As XDocument

            Try
                ' An XML document whose root children are the entries; each child needs date,
                ' name, status and type elements.
                logs = Logging.Client.GetLogFile()

                ' Reverse puts the newest entries first, which assumes the file appends in time
                ' order.
                For Each log In logs.Root.Elements.Reverse
                    Dim newLog = New DataLoaderLogEntry
                    ' The offset is honoured while parsing, so an entry written at 14:00 +02:00
                    ' becomes 12:00:00.0000000Z below.
                    Dim date_ As DateTimeOffset = DateTimeOffset.Parse(log.Element("date").Value)
                    date_ = date_.ToUniversalTime
                    ' A fixed round-trip format, so the receiver can parse it whatever the local
                    ' culture.
                    newLog.Date = date_.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
                    newLog.Name = log.Element("name").Value
                    newLog.Status = log.Element("status").Value
                    newLog.Type = log.Element("type").Value
                    desc.Add(newLog)
                Next

                ' A missing element throws before this line; entries collected before the throw
                ' are still posted, together with the error text.
                error_message = "Success"
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Result = error_message,
                                     .Logs = desc}
                WebServiceRequest("DataLoader/GetLogCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetLog.", e, 3)
                Core.LogWindowsEvent("GetLog result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " GetSystemLog "

        ''' <summary>
        ''' Collects up to 300 recent service log entries, newest first, either from the portable
        ''' log file or from the Windows Application event log. The result and the entries are
        ''' posted together as one JSON string.
        ''' </summary>
        Public Sub GetSystemLogs()
            Dim error_message As String = "Unknown error"
            Dim desc As New List(Of DataLoaderSystemLogEntry)

            Try
                ' Portable installs write a text log file instead of using the event log.
                If PortableSettings.IsPortable() Then
                    ' Reads the whole file; the loop below walks it from the last line backward.
                    Dim lines As String() = File.ReadAllLines(PortableSettings.DATALOADER_LOG_FILE_PATH)

                    For i = lines.Count - 1 To 0 Step -1
                        ' Keeps only lines that split into at least four pieces on '[' and ']',
                        ' such as "[T][L] msg", which splits into "", "T", "", "L", " msg".
                        If Not String.IsNullOrWhiteSpace(lines(i)) AndAlso lines(i).Split("[]".ToCharArray()).Length >= 4 Then
                            Dim logEntry As New DataLoaderSystemLogEntry()
                            ' Piece 1 is the text inside the first brackets; piece 3, on the next
                            ' line, is the text inside the second.
                            logEntry.Date = lines(i).Split("[]".ToCharArray())(1)
                            logEntry.Source = "Data Loader"
                            logEntry.Level = lines(i).Split("[]".ToCharArray())(3)
                            ' Message text starts two characters after the second ']'. In "[T][L]
                            ' msg" that ']' is at index 5, so the message starts at 7 and is
                            ' "msg". Min keeps the start within the line when no text follows.
                            logEntry.Message = lines(i).Substring(Math.Min(lines(i).IndexOf("]", lines(i).IndexOf("]") + 1) + 2, lines(i).Length))

                            desc.Add(logEntry)

                            ' Stops at 300 collected entries, not at 300 lines read.
                            If desc.Count = 300 Then Exit For
                        End If
                    Next
                Else
                    ' First throws when no Application log exists; the Catch below turns that into
                    ' the posted error text.
                    Dim appLog = EventLog.GetEventLogs.Where(Function(X) X.LogDisplayName = "Application").First.Entries
                    Dim source_name = "TalvoLio DataLoader Service"
                    Dim search_name = "DataLoaderService"
                    ' 64-bit processes log under a suffixed source name, and their runtime crash
                    ' messages mention the 64-bit service name.
                    If Environment.Is64BitProcess Then
                        source_name &= " (64-bit)"
                        search_name &= "64"
                    End If

                    ' Entries are indexed oldest first, so counting down returns the newest first.
                    For i = appLog.Count - 1 To 0 Step -1
                        Dim log As EventLogEntry = appLog(i)
                        ' Includes the service's own entries and runtime entries whose text names
                        ' this service.
                        If log.Source = source_name OrElse (log.Source = ".NET Runtime" AndAlso log.Message.Contains(search_name)) Then
                            Dim logEntry As New DataLoaderSystemLogEntry()
                            logEntry.Date = log.TimeGenerated.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ")
                            logEntry.Source = log.Source

                            ' Audit entries are skipped before they are added, so they never count
                            ' towards the 300 limit.
                            Select Case log.EntryType
                                Case EventLogEntryType.SuccessAudit, EventLogEntryType.FailureAudit
                                    Continue For ' ignore audits
                                Case EventLogEntryType.Error
                                    logEntry.Level = "error"
                                Case EventLogEntryType.Information
                                    logEntry.Level = "information"
                                Case EventLogEntryType.Warning
                                    logEntry.Level = "warning"
                            End Select
                            Try 'for .NET Runtime events
                                ' Fills placeholders from the replacement strings; text that is
                                ' not a valid format string is kept as written.
                                logEntry.Message = String.Format(log.Message, log.ReplacementStrings)
                            Catch ex As Exception
                                logEntry.Message = log.Message
                            End Try

                            desc.Add(logEntry)

                            ' Stops after 300 entries or at the first entry older than 90 days;
                            ' that older entry is already in the list.
                            If desc.Count = 300 Or DateTimeOffset.Now.Subtract(log.TimeGenerated.ToUniversalTime) > TimeSpan.FromDays(90) Then Exit For
                        End If
                    Next
                End If

                error_message = "Success"
            Catch e As Exception
                error_message = e.Message
                If e.InnerException IsNot Nothing Then error_message &= " " & e.InnerException.Message
            End Try

            Try
                ' Lifts the default length limit, since 300 messages can exceed it.
                Dim ser As New JavaScriptSerializer : ser.MaxJsonLength = Integer.MaxValue
                Dim json = ser.Serialize(New With {.Result = error_message,
                                                   .Logs = desc})
                WebServiceRequest("DataLoader/GetSystemLogCallback", "POST", New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                                                                 .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                                                                 .Result = json})
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending result of GetSystemLog.", e, 3)
                Core.LogWindowsEvent("GetSystemLog result was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

#Region " Log "

        ''' <summary>
        ''' Returns the job's output log as text at the moment of the call, which may be while
        ''' LoadData is still running.
        ''' </summary>
        Public Function GetTaskLog() As String
            Return Result.OutputLog.ToString
        End Function

#End Region

#Region " Abort "

        ''' <summary>
        ''' Only requests the abort; reading stops at the next batch boundary in
        ''' LoadDataFromDataReader, where code 4 is raised.
        ''' </summary>
        Public Sub AbortTask()
            _MustAbort = True
        End Sub

        ''' <summary>
        ''' Polled by data readers between batches; it never resets the flag.
        ''' </summary>
        Public Function MustAbort() As Boolean
            Return _MustAbort
        End Function

#End Region

#Region " Logout "

        ''' <summary>
        ''' Ends the web service session used by this job; errors are logged and not rethrown, so
        ''' LoadData still returns its result.
        ''' </summary>
        Private Sub Logout()
            Try
                WebServiceRequest("Login/LogoutSession", "POST", New With {.SessionKey = DataLoadInfo.TalvoLioSessionKey})
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred logging out.", e, 3)
            End Try
        End Sub

#End Region

#Region " DataLoad "

        ''' <summary>
        ''' Registers the transfer with the service and stores the table name that later uploads
        ''' target. It must succeed before SendDataAsync can run.
        ''' </summary>
        Public Sub InitializeDataLoad(initializeParameters As InitializeDataLoadParameters)
            Result.OutputLog.NewLine("Initialize data transfer", FormattingOptions.None, True, False, True)

            ' The job's identifiers are copied in, so values supplied by the caller for these
            ' fields are overwritten.
            initializeParameters.DataCloneRecId = DataLoadInfo.DataCloneRecId
            initializeParameters.DataConnectionRecId = DataLoadInfo.DataConnectionRecId
            initializeParameters.JobRecId = DataLoadInfo.JobWorkerTaskRecId

            ' Built by hand rather than through CreateWebServiceRequest, but with the same base
            ' URL, proxy settings and session cookie.
            Dim webRequest = New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/Initialize", "POST", "gzip, deflate")
            Configuration.ApplyProxySettings(webRequest.Base)
            webRequest.SetCookie("i_session", DataLoadInfo.TalvoLioSessionKey)
            webRequest.SetContentAsJson(initializeParameters)

            Try
                ' The body is a JSON string, so its surrounding quotes are trimmed; a response of
                ' "abc" in quotes becomes abc.
                Dim result = webRequest.GetResponseAsText().Trim(""""c)

                ' The service must confirm the table name the job expects; any other name fails
                ' with code 101 and no table is stored.
                If result <> DataLoadInfo.DataLoadTable Then Throw New DornetorException("DataLoadTable name does not match.", 101, Nothing)
                DataLoadTable = result
            Catch e As Exception When TypeOf e IsNot DornetorException
                Me.Result.ExitCode = 101
                Throw
            End Try

            ' Reached only on success; logs the time this step took.
            Me.Result.OutputLog.WriteElapsedTime(True, True, FormattingOptions.None)
        End Sub

        ''' <summary>
        ''' Asks the service to delete the current import table; errors reach the caller.
        ''' </summary>
        Private Sub DeleteDataImport()
            Try
                WebServiceRequest("DataLoader/" & DataLoadTable & "/Kill", "DELETE")
            Catch e As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Posts the final log and process mode to the endpoint for this job's table. DataLoadTable
        ''' is set whenever ExitCode is 0 after a load.
        ''' </summary>
        Private Sub ReportSuccess()
            Try
                WebServiceRequest("DataLoader/" & DataLoadTable & "/ReportSuccess", "POST",
                                  New With {.JobRecId = DataLoadInfo.JobWorkerTaskRecId,
                                            .Log = Result.OutputLog.ToString(),
                                            .ProcessMode = DataLoadInfo.ProcessMode})
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred reporting the success of the DataLoader process.", e, 3)
            End Try
        End Sub

        ''' <summary>
        ''' Uses a path without the table name, because failures can occur before a table exists;
        ''' the table name, possibly Nothing, goes in the body.
        ''' </summary>
        Private Sub ReportFailure()
            Try
                WebServiceRequest("DataLoader/ReportFailure", "POST",
                                  New With {.JobRecId = DataLoadInfo.JobWorkerTaskRecId,
                                            .Log = Result.OutputLog.ToString(),
                                            .ExitCode = Result.ExitCode,
                                            .DataLoadTable = DataLoadTable})
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "An error occurred reporting the failure of the DataLoader process.", e, 3)
            End Try
        End Sub

        ''' <summary>
        ''' Central request builder: joins the regional base URL and the relative path, accepts gzip
        ''' and deflate, applies the proxy settings and adds the session cookie.
        ''' </summary>
        Private Function CreateWebServiceRequest(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing) As AdvancedHttpWebRequest
            Dim webRequest = New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/" & pRelativePath, pMethod, "gzip, deflate")
            Configuration.ApplyProxySettings(webRequest.Base)
            webRequest.SetCookie("i_session", DataLoadInfo.TalvoLioSessionKey)
            ' Objects are serialized to JSON with no length limit.
            If pContent IsNot Nothing Then
                Dim ser As New JavaScriptSerializer : ser.MaxJsonLength = Integer.MaxValue
                webRequest.SetContent("application/json", ser.Serialize(pContent))
            Else
                ' A request without a body declares an empty one explicitly.
                webRequest.Base.ContentLength = 0
            End If
            Return webRequest
        End Function

        ''' <summary>
        ''' Sends and ignores the response body; HTTP or network failures surface as exceptions from
        ''' Send.
        ''' </summary>
        Private Sub WebServiceRequest(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing)
            Dim webRequest = CreateWebServiceRequest(pRelativePath, pMethod, pContent)
            webRequest.Send()
        End Sub

        ''' <summary>
        ''' Parses the response body as T, for example the Date returned by Common/UTC in the
        ''' constructor.
        ''' </summary>
        Private Function WebServiceRequest(Of T)(pRelativePath As String, pMethod As String, Optional pContent As Object = Nothing) As T
            Dim webRequest = CreateWebServiceRequest(pRelativePath, pMethod, pContent)
            Return webRequest.GetResponseAs(Of T)()
        End Function

        ''' <summary>
        ''' Posts one step of a detailed connection test. Failures are logged and never thrown, so a
        ''' broken callback cannot interrupt the test sequence.
        ''' </summary>
        Public Sub SendTestConnectionLog(logStatus As String, Optional resXMessage As String = Nothing, Optional optionalInfo As List(Of String) = Nothing)
            Try
                Dim data = New With {.SessionKey = Me.DataLoadInfo.TalvoLioSessionKey,
                                     .RequestId = Me.DataLoadInfo.TalvoLioHubRequestId,
                                     .Status = logStatus,
                                     .Message = resXMessage,
                                     .OptionalInfos = optionalInfo}
                ' The response is parsed as a dictionary and discarded; only a failed call matters
                ' here.
                WebServiceRequest(Of Dictionary(Of String, Object))("DataLoader/TestDataConnectionDetailedCallback", "POST", data)
            Catch e As Exception
                Logging.Server.AddLogEntry(DataLoadInfo.TalvoLioSessionKey, "Error sending log of test connection detailed.", e, 3)
                Core.LogWindowsEvent("TestConnectionDetailed log was not sent to TalvoLio.", e, EventLogEntryType.Error)
            End Try
        End Sub

#End Region

    End Class

End Namespace
