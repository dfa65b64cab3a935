' Keeps one SignalR hub connection to a remote service and turns each message the server pushes
' into work on this machine. OpenSocketConnection first asks the web service for the hub URL. It
' then builds the connection and proxy, binds one handler per hub message, starts the connection
' and finally POSTs this machine's token and details, which include the new connection id. Each
' handler runs on its own long-running task: it fetches the request details by GUID through
' GetTemporaryRequestDataLoadInfo, checks the token, does the work through a DataLoader or
' MachineInfo, and reports back by POSTing to a callback through WebServiceRequest. Several values
' are shared: the connection and proxy, a map of running loads keyed by job task record id, a
' bounded queue of recently accepted load tables, and the time of the last connection check.
' Handlers that find the token invalid signal _MainLoopWait and stop the connection so the
' surrounding loop can react.
Imports System.Web.Services
Imports Dornetor.WebRequests
Imports Dornetor.Exceptions
Imports Microsoft.AspNet.SignalR.Client
Imports System.Web.Extensions
Imports System.Net
Imports System.IO
Imports System.ServiceModel.Web
Imports System.Threading
Imports Npgsql
Imports System.Collections.Concurrent
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace Dornetor.DataLoader
Public Class Socket
    ''' <summary>
    ''' Proxy for the "dataloaderhub" hub. It is replaced on every connect attempt and stays Nothing
    ''' until the first one, which is why both NotifyShutdown methods test it first.
    ''' </summary>
    Private Shared _Hub As IHubProxy
    ''' <summary>
    ''' The current hub connection, replaced on every attempt. OpenSocketConnection only builds a
    ''' new one when this is Nothing or Disconnected.
    ''' </summary>
    Public Shared _Connection As HubConnection

#Region "Properties"
    ''' <summary>
    ''' Starts at load time and is refreshed after a successful Start and on each ConnectionCheck
    ''' push, so its age tells how long the hub has been silent.
    ''' </summary>
    Public Shared _LastConnectionCheckReceived As DateTimeOffset = DateTimeOffset.Now
    ''' <summary>
    ''' Holds only the loads that are inside LoadData right now, keyed by JobWorkerTaskRecId. Every
    ''' read and write locks on the dictionary itself, because LoadData, AbortTask and GetTaskLog
    ''' run on separate tasks.
    ''' </summary>
    Private Shared _DataLoaders As New Dictionary (Of Long, DataLoader)
    ''' <summary>
    ''' The last 50 DataLoadTable values that LoadData accepted. A repeat inside that window is
    ''' refused, and GetTaskLog uses it to tell a finished task from an unknown one. After 51
    ''' distinct loads the first drops out, so a repeat of it would be accepted again.
    ''' </summary>
    Private Shared _ProcessedDataLoads As New FixedSizedQueue(Of String)(50)
#End Region

#Region "Constructors and Destructors"
    ''' <summary>
    ''' Empty instance constructor; every member of the class is Shared.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True at once when a connection exists in any state other than Disconnected.
    ''' Otherwise it makes up to 20 connect-and-register attempts. It returns False when all
    ''' attempts fail, when the token is missing or invalid, or when the token is already used
    ''' elsewhere.
    ''' </summary>
    Public Shared Function OpenSocketConnection() As Boolean
        Dim lRetVal As Boolean = False
        Dim lCounter As Integer = 0

        'We will try to connect up to 20 times, until it succeeds. As a fall back, the whole service restarts, so no use trying longer than that.
        If _Connection Is Nothing OrElse _Connection.State = ConnectionState.Disconnected Then
            ' The loop stops on the first registered success or after the 20th attempt. The token
            ' errors in the catch leave earlier, through Exit Do or Return.
            Do Until lCounter >= 20 OrElse lRetVal = True
                lCounter += 1

                Try
                    ' These two locals belong to this attempt only and are captured by this
                    ' connection's Closed handler, so each connection logs and signals its close
                    ' at most once even if Closed fires again.
                    Dim iDisconnectDone As New Object
                    Dim iDisconnectCalled As Boolean = False

                    ' The hub URL is requested from Configuration.WsUrl with the current token in
                    ' the path. Registration and callbacks later use RegionWsUrl instead.
                    Dim lReq = New Dornetor.WebRequests.AdvancedHttpWebRequest(Configuration.WsUrl & "dataloader/token/" & MachineInfo.CurrentToken() & "/signalrurl", "GET", "gzip, deflate")
                    Configuration.ApplyProxySettings(lReq.Base)

                    ' Obtain the signalr url to use.
                    'However sometimes it comes with an extra backslash in it.
                    Dim lSignalRUrl As String = lReq.GetResponseAsText()?.Trim(""""c)?.Replace("\/", "/")
                    ' The ?. chain yields Nothing when the response is Nothing, so a missing body
                    ' and a blank one both fail here and fall into the retry path. A body of
                    ' "a\/b" including its quotes becomes a/b before this check.
                    If (String.IsNullOrWhiteSpace(lSignalRUrl)) Then
                        Throw New DornetorException("Empty response from the server.", Nothing)
                    End If

                    ' A fresh connection per attempt; the catch below stops the previous one
                    ' before the next pass replaces it.
                    _Connection = New HubConnection(lSignalRUrl)
                    ' Proxy settings are applied to the hub connection as well as to the plain
                    ' HTTP requests.
                    Configuration.ApplyProxySettings(_Connection)
                    ' Handlers must be bound on this proxy before Start below, so that no pushed
                    ' message arrives unbound.
                    _Hub = _Connection.CreateHubProxy("dataloaderhub")

                    'Start the task in an asynchronous manner so the handler can return.
                    'Execute the call on a separate thread asynchronously as we are blocking the current request until the result has been commited to this very system.
                    _Hub.On(Of Long)("AbortTask", 
                        Sub(jobRecId)
                            ' AbortTask is the only handler whose payload is the job task id
                            ' itself. Every handler hands its work to StartNew with LongRunning,
                            ' so the SignalR receive path returns at once while the work runs on
                            ' its own thread.
                            Threading.Tasks.Task.Factory.StartNew(Sub() AbortTask(jobRecId), TaskCreationOptions.LongRunning)
                        End Sub)


                    ' Handlers typed Of Guid get only a request key; the real parameters are
                    ' fetched over HTTP by GetTemporaryRequestDataLoadInfo inside each method.
                    _Hub.On(Of Guid)("AddSecondaryTokenFromAdminAPI",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() AddSecondaryTokenFromAdminAPI(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    ' ConnectionCheck carries a string connection id instead of a request key.
                    _Hub.On(Of String)("ConnectionCheck",
                        Sub(callbackConnectionId)
                            Threading.Tasks.Task.Factory.StartNew(Sub() ConnectionCheck(callbackConnectionId), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetDatabases",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetDatabases(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetOdbcDataSources",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetOdbcDataSources(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetLog",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetLog(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetRowCount",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetRowCount(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetServers",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetServers(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetSystemLog",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetSystemLog(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetTableColumns",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetTableColumns(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetTables",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetTables(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("GetTaskLog",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetTaskLog(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    ' The hub message name "ListSecondaryTokens" differs from the method it runs.
                    _Hub.On(Of Guid)("ListSecondaryTokens",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() ListSecondaryTokensFromAdminAPI(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("LoadData",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() LoadData(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("PreviewData",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() PreviewData(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("RemoveSecondaryTokenFromAdminAPI",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() RemoveSecondaryTokenFromAdminAPI(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    ' The "Status" message runs GetStatus.
                    _Hub.On(Of Guid)("Status",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() GetStatus(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("TestConnection",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() TestConnection(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    _Hub.On(Of Guid)("TestDataConnectionDetailed",
                        Sub(requestGuid)
                            Threading.Tasks.Task.Factory.StartNew(Sub() TestDataConnectionDetailed(requestGuid), TaskCreationOptions.LongRunning)
                        End Sub)

                    ' Update carries no payload, so the untyped On overload is used.
                    _Hub.On("Update",
                        Sub()
                            Threading.Tasks.Task.Factory.StartNew(Sub() Update(), TaskCreationOptions.LongRunning)
                        End Sub)
                    ' Something went wrong, disconnect here most so we can retry next loop.
                    AddHandler _Connection.Closed,
                        Sub()
                            ' The lock and flag let only the first Closed event of this attempt's
                            ' connection log and signal. Later events exit here.
                            SyncLock iDisconnectDone
                                If iDisconnectCalled = True Then
                                    Exit Sub
                                Else
                                    iDisconnectCalled = True
                                End If
                            End SyncLock

                            LogWindowsEvent("Disconnected from TalvoLio endpoint.", , EventLogEntryType.Information)

                            ' Signalling _MainLoopWait is how a dropped connection is passed
                            ' outward. It may still be Nothing, so it is tested first.
                            If (_MainLoopWait IsNot Nothing) Then
                                _MainLoopWait.Set()
                            End If
                        End Sub

                    LogWindowsEvent($"Connecting to TalvoLio endpoint ({Configuration.RegionWsUrl})...", , EventLogEntryType.Information)
                    ' Matches the two-minute wait on Start below, so a slow transport negotiation
                    ' does not exceed the wait.
                    _Connection.TransportConnectTimeout = TimeSpan.FromMinutes(2)

                    ' Start returns a Task. Wait returns False if it has not finished in two
                    ' minutes, and that case becomes a TimeoutException so the catch retries. A
                    ' faulted start comes out of Wait as an AggregateException and is handled by
                    ' the last branch of the catch.
                    If Not _Connection.Start().Wait(TimeSpan.FromMinutes(2)) Then
                        Throw New TimeoutException("Could not connect to TalvoLio endpoint in a timely fashion.")
                    End If

                    ' Connecting means we received a connection check
                    _LastConnectionCheckReceived = DateTimeOffset.Now
                    ' Registration must follow a successful Start because it sends
                    ' _Connection.ConnectionId. A rejected primary token throws, so lRetVal stays
                    ' False and the attempt counts as failed.
                    lRetVal = RegisterConnectionWithDataLoader(MachineInfo.CurrentToken(), False)
                    If (lRetVal) Then
                        LogWindowsEvent($"Connection ID: {_Connection.ConnectionId}.", , EventLogEntryType.Information)
                        LogWindowsEvent("Data Loader is now ready and listening.", , EventLogEntryType.Information)
                    End If
                Catch ex As Exception
                    lRetVal = False
                    ' TryCast gives Nothing for any other exception type, which sends those
                    ' exceptions to the later branches.
                    Dim lWebFault As WebFaultException = TryCast(ex, WebFaultException)

                    If (lWebFault IsNot Nothing) Then
                        'Process the WebFault handler here.

                        Select Case CInt(lWebFault.StatusCode)
                            ' A missing or invalid token stops all retries at once and marks the
                            ' token invalid. Retrying with the same token could not succeed.
                            Case SecurityTokenAPIWebFaultCode.SecurityTokenHeaderMissing
                                LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint. The Security Token was missing.", lWebFault, EventLogEntryType.Error)
                                MachineInfo.SetTokenValidFlag(False)
                                Exit Do
                            Case SecurityTokenAPIWebFaultCode.SecurityTokenInvalid
                                LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint. The Security Token was invalid.", lWebFault, EventLogEntryType.Error)
                                MachineInfo.SetTokenValidFlag(False)
                                Exit Do
                            ' Unknown fault codes are only logged, and the loop tries again after
                            ' the pause.
                            Case SecurityTokenAPIWebFaultCode.UnknownError
                                LogWindowsEvent("An unknown error occurred connecting to the TalvoLio endpoint.", lWebFault, EventLogEntryType.Error)
                            Case Else
                                LogWindowsEvent("An unknown error occurred connecting to the TalvoLio endpoint.", lWebFault, EventLogEntryType.Error)
                        End Select
                    ElseIf TypeOf ex Is DornetorException Then
                        ' Only TokenAlreadyUsed returns at once. Other DornetorException codes,
                        ' including a rejected primary registration, are logged and retried.
                        If DirectCast(ex, DornetorException).ErrorCode = SecurityTokenCode.TokenAlreadyUsed Then
                            LogWindowsEvent("Security token is already used by another DataLoader.", , EventLogEntryType.Error)
                            MachineInfo.SetTokenValidFlag(False)
                            ' This return also skips stopping the connection and the two-second
                            ' pause below.
                            Return False
                        Else
                            LogWindowsEvent(ex.Message, ex, EventLogEntryType.Error)
                        End If
                    Else
                        LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint.", ex, EventLogEntryType.Error)
                    End If

                    Try
                        ' Stops a half-open connection so the next attempt starts clean. Any error
                        ' while stopping is swallowed so it cannot replace the original failure.
                        If _Connection.State <> ConnectionState.Disconnected Then
                            _Connection.Stop()
                        End If
                    Catch lEx As Exception
                    End Try

                    ' Two seconds after each failed attempt, so 20 failures add 40 seconds of
                    ' sleep on top of the request and connect times.
                    System.Threading.Thread.Sleep(2000)
                End Try
            Loop
        Else
            ' Connected, Connecting and Reconnecting all count as success here, and no new
            ' connection is made.
            Return True
        End If

        Return lRetVal
    End Function

    ''' <summary>
    ''' Sends this machine's token, secondary tokens, machine and OS details, version and hub
    ''' connection id, and checks the integer code in the reply. A primary token returns True on
    ''' Success and throws otherwise. A secondary token returns False instead of throwing. A blank
    ''' token returns True without contacting the server.
    ''' </summary>
    Public Shared Function RegisterConnectionWithDataLoader(token As String, tokenIsSecondary As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(token) Then
            Return True
        End If

        Dim data = New DataLoaderStartupInformation
        data.SecurityToken = token
        data.SecondarySecurityTokens = MachineInfo.GetSecondaryTokens()
        ' The machine name is URL-encoded before it goes into the JSON body.
        data.MachineName = System.Web.HttpUtility.UrlEncode(My.Computer.Name)
        data.MachineId = MachineInfo.GetMachineId()

        data.OSFullName = My.Computer.Info.OSFullName
        data.OSPlatform = My.Computer.Info.OSPlatform
        data.OSVersion = My.Computer.Info.OSVersion
        data.TotalPhysicalMemory = My.Computer.Info.TotalPhysicalMemory
        data.InstalledUICulture = My.Computer.Info.InstalledUICulture.EnglishName
        data.Is64BitOperatingSystem = Environment.Is64BitOperatingSystem

        ' The version reported is the file version of the running assembly, the same value
        ' GetStatus sends.
        data.Version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString
        data.InstallationFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        data.IsPortable = PortableSettings.IsPortable

        ' Needs _Connection to be non-Nothing, so this method may only run after
        ' OpenSocketConnection has created a connection.
        data.ConnectionId = _Connection.ConnectionId

        Try
            'Post the data.
            Dim lReq = New Dornetor.WebRequests.AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/UpdateStartupInformation", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(lReq.Base)

            ' The request is built with "GET" and switched to POST before the body is attached.
            lReq.Method = "POST"
            ' The startup details are wrapped in an object, so the body is {"data": {...}}.
            lReq.SetContent("application/json", (New JavaScriptSerializer).Serialize(New With {.data = data}))
            ' The reply body is read as a single integer code and compared with
            ' DataLoaderWebFaultCode.Success.
            Dim lResponseCode As Integer = lReq.GetResponseAs(Of Integer)()

            If lResponseCode = DataLoaderWebFaultCode.Success Then
                LogWindowsEvent("Registered successfully. Token" & If(tokenIsSecondary, " (secondary)", "") & ": " & MaskToken(token) & ".", , EventLogEntryType.Information)

                'Inform about the secondary tokens registration result.
                If Not tokenIsSecondary AndAlso data.SecondarySecurityTokens IsNot Nothing AndAlso data.SecondarySecurityTokens.Count > 0 Then
                    ' This is just for logging, since all the results are already logged.
                    LogWindowsEvent("Attempted to register secondary tokens. Check Application Logs or Secondary Tokens Status via API for more information.", , EventLogEntryType.Information)
                End If

                Return True
            Else
                ' Whether we get an error, invalid response, or some other thing, here we throw an exception. EXCEPT if it fails for a secondary token. In that case we just log it and it will 
                ' be removed from the list of the Registered secondary tokens.
                If tokenIsSecondary Then
                    LogWindowsEvent("Unable to register token (secondary): " & MaskToken(token) & ".", , EventLogEntryType.Error)
                    Return False
                Else
                    ' The exception is built from the response code. OpenSocketConnection's catch
                    ' reads ErrorCode from such exceptions to spot TokenAlreadyUsed.
                    Throw New DornetorException(lResponseCode, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Transport and parse errors are treated like a rejection. For a secondary token they
            ' are logged and turned into False; for the primary token, Throw rethrows and keeps
            ' the original stack trace.
            If tokenIsSecondary Then
                LogWindowsEvent("Unable to register token (secondary): " & MaskToken(token) & ".", , EventLogEntryType.Error)
                Return False
            Else
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' POSTs {"token": ...} to unregister a secondary token. It never throws: it returns True only
    ''' for the Success code, returns False on any other code or error, and returns True for a blank
    ''' token.
    ''' </summary>
    Public Shared Function UnregisterConnectionWithDataLoader(token As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then
            Return True
        End If

        Try
            'Post the data.
            Dim lReq = New Dornetor.WebRequests.AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/Unregister", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(lReq.Base)

            lReq.Method = "POST"
            lReq.SetContent("application/json", (New JavaScriptSerializer).Serialize(New With {.token = token}))
            Dim lResponseCode As Integer = lReq.GetResponseAs(Of Integer)()

            If lResponseCode = DataLoaderWebFaultCode.Success Then
                LogWindowsEvent("Unregistered successfully. Token (secondary): " & MaskToken(token) & ".", , EventLogEntryType.Information)
                Return True
            Else
                LogWindowsEvent("Unable to to unregister token (secondary): " & MaskToken(token) & ".", , EventLogEntryType.Error)
                Return False
            End If

        Catch ex As Exception
            'Ignore this error.
            LogWindowsEvent("Unable to to unregister token (secondary): " & MaskToken(token) & ".", , EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the last four characters for logs: "abcd1234" becomes "****1234". Empty, Nothing,
    ''' or four characters or fewer give "****", so a short token is never shown.
    ''' </summary>
    Private Shared Function MaskToken(token As String) As String
        If String.IsNullOrEmpty(token) OrElse token.Length <= 4 Then
            Return "****"
        End If
        Return "****" & token.Substring(token.Length - 4)
    End Function

    ''' <summary>
    ''' Runs the hub call on a new thread so the caller does not block while the call is sent. The
    ''' Task returned by Invoke is not waited on.
    ''' </summary>
    Public Shared Sub NotifyShutdownAsync()
        Dim lThread As New Thread(
            Sub()
                If _Hub IsNot Nothing Then
                    _Hub.Invoke("NotifyShutdown") 'This must post a return value
                End If
            End Sub)
        lThread.Start()
    End Sub

    ''' <summary>
    ''' The same hub call, made on the caller's thread. The returned Task is not waited on here
    ''' either.
    ''' </summary>
    Public Shared Sub NotifyShutdownSync()
        If _Hub IsNot Nothing Then
            _Hub.Invoke("NotifyShutdown") 'This must post a return value
        End If
    End Sub
#End Region

#Region "Code"
    ''' <summary>
    ''' The flag is set first so that LoadData's Finally can apply the update once the last running
    ''' load ends. The update only runs here when nothing is running at the moment the message
    ''' arrives.
    ''' </summary>
    Private Shared Sub Update()
        _MustUpdate = True 'This will prevent a next loop from running until the update has been applied, cancelled or failed.

        If (Interlocked.Read(_ProcessesRunning) <= 0) Then
            Core.Update()
        End If
    End Sub
#End Region

#Region "Code/Secondary Token Management"
    ''' <summary>
    ''' The token to add arrives in the AuthPassword field of the fetched request. Success is
    ''' reported with only the connection and hub request ids. A failure is logged to the server log
    ''' and the event log, and no failure callback is sent.
    ''' </summary>
    Private Shared Sub AddSecondaryTokenFromAdminAPI(pRequestGuid As Guid)
        ' The fetch sits before the Try because the catch reads lInfo.TalvoLioSessionKey, so the
        ' fetch has to succeed first.
        Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            MachineInfo.AddSecondaryToken(lInfo.AuthPassword)

            'Notify the caller that the operation succeeded. If an exception occurs when sending this success notification, it will be logged in the catch below.
            WebServiceRequest("DataLoader/AddSecondaryTokenCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.SignalRConnectionId, lInfo.TalvoLioHubRequestId})

        Catch ex As Exception
            Logging.Server.AddLogEntry(lInfo.TalvoLioSessionKey, "Error adding secondary token to DataLoader.", ex, 3, "AddSecondaryTokenFromAdminAPI")
            LogWindowsEvent("AddSecondaryTokenFromAdminAPI result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the add handler: the token to remove comes from AuthPassword, and success is
    ''' reported with the same two ids.
    ''' </summary>
    Private Shared Sub RemoveSecondaryTokenFromAdminAPI(pRequestGuid As Guid)
        Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            MachineInfo.RemoveSecondaryToken(lInfo.AuthPassword)

            'Notify the caller that the operation succeeded. If an exception occurs when sending this success notification, it will be logged in the catch below.
            WebServiceRequest("DataLoader/RemoveSecondaryTokenCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.SignalRConnectionId, lInfo.TalvoLioHubRequestId})

        Catch ex As Exception
            Logging.Server.AddLogEntry(lInfo.TalvoLioSessionKey, "Error removing secondary token to DataLoader.", ex, 3, "RemoveSecondaryTokenFromAdminAPI")
            LogWindowsEvent("RemoveSecondaryTokenFromAdminAPI result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is changed on this machine. The current secondary token list is sent as a third
    ''' member of the callback body.
    ''' </summary>
    Private Shared Sub ListSecondaryTokensFromAdminAPI(pRequestGuid As Guid)
        Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            'Notify the caller that the operation succeeded. If an exception occurs when sending this success notification, it will be logged in the catch below.
            WebServiceRequest("DataLoader/ListSecondaryTokensCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.SignalRConnectionId, lInfo.TalvoLioHubRequestId, MachineInfo.GetSecondaryTokens()})

        Catch ex As Exception
            Logging.Server.AddLogEntry(lInfo.TalvoLioSessionKey, "Error listing secondary tokens of DataLoader.", ex, 3, "ListSecondaryTokensFromAdminAPI")
            LogWindowsEvent("ListSecondaryTokensFromAdminAPI result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Reports the token validity flag, the assembly file version and the running-load count from
    ''' _ProcessesRunning. This is the one data handler that answers without first checking the
    ''' token, so the caller can learn the token is invalid.
    ''' </summary>
    Private Shared Sub GetStatus(pRequestGuid As Guid)
        Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            WebServiceRequest("DataLoader/GetStatusCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .IsTokenValid = MachineInfo.IsTokenValid(), .Version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString, _ProcessesRunning})

        Catch ex As Exception
            Logging.Server.AddLogEntry(lInfo.TalvoLioSessionKey, "Error sending status of DataLoader.", ex, 3, "GetStatus")
            LogWindowsEvent("GetStatus result was not sent to TalvoLio.", ex, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: fetch the request; refuse while updating or when the token is
    ''' bad; acknowledge; skip a duplicate; count and register the load; run it; then undo the count
    ''' and the registration. Any failure is logged by the outer catch.
    ''' </summary>
    Private Shared Sub LoadData(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            ' While an update is being applied, the server gets a ReportFailure with the Updating
            ' code. The request is not acknowledged and the connection stays up.
            If (_Updating = True) Then
                Try
                    WebServiceRequest("DataLoader/ReportFailure", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.JobWorkerTaskRecId, .Message = "DataLoader is currently auto-updating. Please try again in a minute.", .ErrorCode = CInt(DataLoaderWebFaultCode.Updating), .Details = Nothing})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending updating status.", lEx, EventLogEntryType.Error)
                End Try

                Exit Sub
            ElseIf Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/ReportFailure", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.JobWorkerTaskRecId, .Message = "DataLoader security token is not valid.", .ErrorCode = CInt(DataLoaderWebFaultCode.TokenNotValid), .Details = Nothing})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending invalid token status.", lEx, EventLogEntryType.Error)
                End Try

                ' A bad token is reported as a failure, then the outer loop is signalled and the
                ' connection stopped, so no further requests are taken with it. The same sequence
                ' appears in every handler below that checks the token.
                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                ' Stopping raises Closed, whose handler logs once and signals _MainLoopWait again.
                _Connection.Stop()

                Exit Sub
            End If

            Try
                ' The load is acknowledged before the duplicate check and before any work. If the
                ' acknowledgement fails, the load is dropped after logging, and no failure report
                ' is sent.
                WebServiceRequest("DataLoader/AcknowledgeDataLoad", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.SignalRConnectionId, lInfo.TalvoLioHubRequestId})
            Catch lEx As Exception
                LogWindowsEvent("Error sending AcknowledgeDataLoad.", lEx, EventLogEntryType.Error)
                Exit Sub
            End Try

            ' Locking the queue makes Contains and Enqueue one step, so two concurrent LoadData
            ' calls for the same table cannot both pass. The counter is not raised yet, so an
            ' early exit leaves nothing to undo.
            SyncLock _ProcessedDataLoads
                If _ProcessedDataLoads.Contains(lInfo.DataLoadTable) Then
                    LogWindowsEvent($"DataLoader already sent its acknowledge for this DataLoad: {lInfo.DataLoadTable}", Nothing, EventLogEntryType.Warning)
                    Exit Sub
                Else
                    _ProcessedDataLoads.Enqueue(lInfo.DataLoadTable)
                End If
            End SyncLock

            ' Counting starts before the DataLoader is built, so an Update message that arrives
            ' now sees a load running and waits for it.
            Interlocked.Increment(_ProcessesRunning)
            ' Records whether this call's entry went into the dictionary. If Add throws for a
            ' JobWorkerTaskRecId already present, Finally then leaves the other load's entry in
            ' place.
            Dim lAdded As Boolean = False
            Try
                Dim lDataLoader = New DataLoader(lInfo)

                Logging.Client.AddLogEntry(lInfo, lDataLoader.UniqueKey)
                SyncLock _DataLoaders
                    _DataLoaders.Add(lInfo.JobWorkerTaskRecId, lDataLoader)
                End SyncLock
                lAdded = True
                ' The load runs on this long-running task. While it runs, AbortTask and GetTaskLog
                ' can reach it through _DataLoaders.
                Dim lDataLoaderResult = lDataLoader.LoadData()
                Logging.Client.UpdateLogEntry(lDataLoader.UniqueKey, lDataLoaderResult)

            Finally
                ' Whichever load finishes last applies a pending update. With two loads running
                ' when Update arrives, the count goes 2 to 1 with no update, then 1 to 0 and
                ' Core.Update runs.
                Interlocked.Decrement(_ProcessesRunning)

                If (_MustUpdate AndAlso Interlocked.Read(_ProcessesRunning) <= 0) Then
                    Core.Update()
                End If

                ' The entry is removed after any pending update has been started, and only if this
                ' call added it.
                If lAdded Then
                    SyncLock _DataLoaders
                        _DataLoaders.Remove(lInfo.JobWorkerTaskRecId)
                    End SyncLock
                End If
            End Try

        Catch ex As Exception
            ' Catches failures of the request fetch and of everything else above, including
            ' exceptions from the load itself.
            LogWindowsEvent("Error loading data.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Lists servers. Like the handlers after it, it fetches the request, answers a bad token with
    ''' an error callback and disconnects, and otherwise runs the DataLoader method on this task's
    ''' thread. No callback is posted here on the success path.
    ''' </summary>
    Private Shared Sub GetServers(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    ' Each handler's error body uses its own field names next to the session key
                    ' and hub request id; here the list field is sent as Nothing.
                    WebServiceRequest("DataLoader/GetServersCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid.", .Servers = Nothing})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetServers()

        Catch ex As Exception
            LogWindowsEvent("Error getting servers.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Lists databases, with a Databases field set to Nothing in the bad-token reply.
    ''' </summary>
    Private Shared Sub GetDatabases(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetDatabasesCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid.", .Databases = Nothing})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetDatabases()

        Catch ex As Exception
            LogWindowsEvent("Error getting databases.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Lists ODBC data sources, with DataSources set to Nothing in the bad-token reply.
    ''' </summary>
    Private Shared Sub GetOdbcDataSources(requestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(requestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetOdbcDataSourcesCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid.", .DataSources = Nothing})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetOdbcDataSources()

        Catch ex As Exception
            LogWindowsEvent("Error getting Data Sources for ODBC DataConnection.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Tests a data connection. The bad-token reply puts the message in a Result field.
    ''' </summary>
    Private Shared Sub TestConnection(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/TestDataConnectionCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Result = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.TestConnection()

        Catch ex As Exception
            LogWindowsEvent("Error testing connection.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' The detailed test reports a bad token as Status "ERROR" with an ErrorCode string, not as a
    ''' message.
    ''' </summary>
    Private Shared Sub TestDataConnectionDetailed(requestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(requestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/TestDataConnectionDetailedCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Status = "ERROR", .ErrorCode = "DataLoaderTokenInvalid"})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.

            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.TestConnectionDetailed()
        Catch ex As Exception
            LogWindowsEvent("Error testing connection.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Builds a data preview. The bad-token reply goes to a separate error callback, not to a
    ''' result callback.
    ''' </summary>
    Private Shared Sub PreviewData(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/PreviewDataErrorCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetDataPreview()

        Catch ex As Exception
            LogWindowsEvent("Error getting a preview.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Lists tables; the bad-token reply puts its text in Message.
    ''' </summary>
    Private Shared Sub GetTables(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetTablesCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Message = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetTables()

        Catch ex As Exception
            LogWindowsEvent("Error getting tables.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Lists the columns of a table; the bad-token reply puts its text in Message.
    ''' </summary>
    Private Shared Sub GetTableColumns(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetTableColumnsCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Message = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetTableColumns()

        Catch ex As Exception
            LogWindowsEvent("Error getting columns.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Counts rows; the bad-token reply puts its text in Message.
    ''' </summary>
    Private Shared Sub GetRowCount(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetRowCountCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Message = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetRowCount()

        Catch ex As Exception
            LogWindowsEvent("Error getting row count.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Returns logs through DataLoader.GetLogs; the bad-token reply puts its text in Message.
    ''' </summary>
    Private Shared Sub GetLog(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetLogCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Message = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetLogs()

        Catch ex As Exception
            LogWindowsEvent("Error getting logs.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Returns system logs through DataLoader.GetSystemLogs; the bad-token reply puts its text in
    ''' Message.
    ''' </summary>
    Private Shared Sub GetSystemLog(pRequestGuid As Guid)
        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetSystemLogCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, .Message = "DataLoader security token is not valid."})
                Catch lEx As Exception
                    LogWindowsEvent("Error sending result.", lEx, EventLogEntryType.Error)
                End Try

                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()

                Exit Sub
            End If

            'Execute the task in the current thread.
            Dim lDataLoader = New DataLoader(lInfo)
            lDataLoader.GetSystemLogs()

        Catch ex As Exception
            LogWindowsEvent("Error getting system logs.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one always posts a callback, including for a bad token.
    ''' Disconnecting is left to Finally so the reply goes out first.
    ''' </summary>
    Private Shared Sub GetTaskLog(pRequestGuid As Guid)
        Dim lDisconnect As Boolean = False

        Try
            Dim lInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            Dim lMsg As String
            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                lMsg = "DataLoader security token is not valid."
                lDisconnect = True
            Else
                Dim lDataLoader As DataLoader = Nothing
                Dim lFound As Boolean
                SyncLock _DataLoaders
                    lFound = _DataLoaders.TryGetValue(lInfo.JobWorkerTaskRecId, lDataLoader)
                End SyncLock
                ' The running map is checked first, then the recent acknowledgements. A task whose
                ' table is still among the last 50 but has left the map is "no longer running".
                ' Once 50 newer loads have pushed it out, it is reported as unknown.
                If lFound Then
                    lMsg = lDataLoader.GetTaskLog()
                ElseIf _ProcessedDataLoads.Contains(lInfo.DataLoadTable) Then
                    lMsg = "Task is no longer running on the DataLoader."
                Else
                    lMsg = "Task is unknown by the DataLoader."
                End If
            End If

            'increase size max length of json to avoid issues with big responses. Find more details here: https://docs.microsoft.com/en-us/dotnet/api/system.web.script.serialization.javascriptserializer.maxjsonlength?view=netframework-4.8
            Dim lResponse As String = New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.Serialize(lMsg)

            ' lResponse is already JSON text, so in the posted body it appears as a string that
            ' holds JSON.
            WebServiceRequest("DataLoader/GetTaskLogCallback", "POST", lInfo.TalvoLioSessionKey, New With {lInfo.TalvoLioSessionKey, lInfo.TalvoLioHubRequestId, lInfo.SignalRConnectionId, lResponse})

        Catch ex As Exception
            LogWindowsEvent("Error getting task logs.", ex, EventLogEntryType.Error)

        Finally
            ' Runs whether or not the callback was sent, so a bad token always ends with the
            ' connection stopped.
            If (lDisconnect) Then
                If (_MainLoopWait Is Nothing = False) Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends a fire-and-forget call to RegionWsUrl plus "/" plus the relative path. The session key
    ''' is sent as the i_session cookie when it is not empty. Content is serialized to JSON, and no
    ''' content means a zero-length body. Any HTTP or transport error propagates to the caller,
    ''' which is why every call site wraps it in Try.
    ''' </summary>
    Private Shared Sub WebServiceRequest(pRelativePath As String, pMethod As String, pSessionKey As String, Optional pContent As Object = Nothing)
        Dim lReq = New Dornetor.WebRequests.AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/" & pRelativePath, "GET", "gzip, deflate")
        Configuration.ApplyProxySettings(lReq.Base)

        If Not String.IsNullOrEmpty(pSessionKey) Then
            lReq.SetCookie("i_session", pSessionKey)
        End If

        lReq.Method = pMethod
        If pContent IsNot Nothing Then
            lReq.SetContent("application/json", (New JavaScriptSerializer).Serialize(pContent))
        Else
            ' A request without a body still declares a zero length.
            lReq.Base.ContentLength = 0
        End If

        'We don't care to read the response. If an error happens something will be thrown automatically.
        lReq.Send()
    End Sub

    ''' <summary>
    ''' The timestamp is updated before any network call, so a failed reply still counts as a
    ''' received check. An empty id records the check without replying.
    ''' </summary>
    Private Shared Sub ConnectionCheck(callbackConnectionId As String)
        _LastConnectionCheckReceived = System.DateTimeOffset.Now

        Try
            If Not String.IsNullOrEmpty(callbackConnectionId) Then
                'The connection id is encrypted with the connection ID @ the other end so there's no risk here.
                WebServiceRequest("DataLoader/ConnectionCheckCallback", "POST", "nosessionkey", New With {callbackConnectionId, _Connection.ConnectionId})
            End If
        Catch ex As Exception
            LogWindowsEvent("Error while sending ConnectionCheckCallback.", ex, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Aborts a running load through its DataLoader. If the load is no longer in the map, a failure
    ''' with the SilentError code is reported instead, so the server still gets an answer.
    ''' </summary>
    Private Shared Sub AbortTask(pJobWorkerTaskRecId As Long)
        Try
            Dim lDataLoader As DataLoader = Nothing
            Dim lFound As Boolean
            SyncLock _DataLoaders
                lFound = _DataLoaders.TryGetValue(pJobWorkerTaskRecId, lDataLoader)
            End SyncLock
            If lFound Then
                lDataLoader.AbortTask()
            Else
                'The task was already terminated and the notification arrived late. In this case, we will report a failure ourselves.
                Try
                    ' The connection id is passed where the session key goes, so it is sent as the
                    ' i_session cookie.
                    WebServiceRequest("DataLoader/ReportFailure", "POST", _Connection.ConnectionId, New With {pJobWorkerTaskRecId, .Message = "Data load already ended.", .ErrorCode = CInt(DataLoaderWebFaultCode.SilentError)})

                    ' If we fail to report a successful load up to the Job Worker (host), we just log that on our end, we don't throw any exceptions.
                Catch lEx As Exception
                    Logging.Server.AddLogEntry("nosessionkey", "An error occurred reporting the failure of the DataLoader process.", lEx, 3, "AbortTask")
                End Try
            End If

        Catch ex As Exception
            LogWindowsEvent("Error aborting a task.", ex, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Turns a request GUID into its full parameters with a GET that sends no cookie, and
    ''' deserializes the reply into DataLoadInfo. Any failure throws to the caller, which is why
    ''' every handler calls this first.
    ''' </summary>
    Private Shared Function GetTemporaryRequestDataLoadInfo(pRequestGuid As Guid) As DataLoadInfo
        Dim lReq = New Dornetor.WebRequests.AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/TemporaryRequest/" & pRequestGuid.ToString, "GET", "gzip, deflate")
        Configuration.ApplyProxySettings(lReq.Base)
        lReq.Base.ContentLength = 0
        Return lReq.GetResponseAs(Of DataLoadInfo)()
    End Function

#Region "Data Structures"

    ''' <summary>
    ''' A ConcurrentQueue that is trimmed to Size after each Enqueue. Enqueue is Shadows, not an
    ''' override, so a call made through a reference typed as ConcurrentQueue skips the trim.
    ''' </summary>
    Public Class FixedSizedQueue(Of T)
        Inherits ConcurrentQueue(Of T)
        ''' <summary>
        ''' Makes the trimming of concurrent callers run one at a time; adding and reading stay
        ''' lock-free in the base queue.
        ''' </summary>
        Private ReadOnly syncObject As New Object

        Public Property Size As Integer

        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub

        Public Shadows Sub Enqueue(ByVal obj As T)
            MyBase.Enqueue(obj)
            SyncLock syncObject
                ' The oldest items are removed first. With Size 50, the 51st Enqueue makes Count
                ' 51 and one TryDequeue drops the first item.
                While MyBase.Count > Size
                    Dim outObj As T
                    MyBase.TryDequeue(outObj)
                End While
            End SyncLock
        End Sub

    End Class

#End Region
End Class
End Namespace
