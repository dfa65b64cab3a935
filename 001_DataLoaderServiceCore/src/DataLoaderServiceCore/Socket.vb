' Keeps a SignalR hub connection open to a remote endpoint and runs this service's side of it,
' handling requests to load data, browse servers, databases, tables and columns, read logs, report
' status, abort tasks, sign users on and manage secondary tokens. OpenSocketConnection builds the
' connection, registers a handler for each hub message and then registers the machine through an
' HTTP POST, retrying up to 20 times. Each handler passes only a request GUID or a small value to
' an *Async wrapper, which starts the real work on a long-running Task. That work fetches the
' request details by GUID, does the job and posts its answer to a callback URL. Running data loads
' are shared through the _DataLoaders dictionary, the _ProcessedDataLoads queue and the
' _ProcessesRunning counter, and a pending update waits until that counter reaches zero.
Imports System.Web.Script.Serialization
Imports Microsoft.AspNet.SignalR.Client
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.AspNet.SignalR.Client.Hubs
Imports [Global]
Imports [Global].Enums
Imports System.Web
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Collections.Concurrent
Imports System.IO

Namespace DataLoaderServiceCore
Public Class Socket
    ''' <summary>
    ''' Set to a new proxy on each connection attempt and stays Nothing until the first attempt,
    ''' which is why the shutdown notifiers test it before invoking.
    ''' </summary>
    Private Shared _Hub As IHubProxy = Nothing

    ''' <summary>
    ''' Replaced with a new HubConnection on every connection attempt. Registration reads its
    ''' ConnectionId, and the invalid-token paths stop it directly.
    ''' </summary>
    Public Shared _Connection As HubConnection

    ''' <summary>
    ''' Stamped when a connection starts successfully and again on each ConnectionCheck message from
    ''' the hub.
    ''' </summary>
    Public Shared _LastConnectionCheckReceived As DateTimeOffset = DateTimeOffset.Now

    ''' <summary>
    ''' Holds only the loaders whose LoadData call is running, keyed by JobWorkerTaskRecId. Handlers
    ''' run on separate tasks, so every read and write goes through SyncLock on the dictionary
    ''' itself.
    ''' </summary>
    Private Shared _DataLoaders As New Dictionary(Of Integer, DataLoader)

    ''' <summary>
    ''' Remembers the DataLoadTable of the last 50 accepted loads. LoadData ignores a request whose
    ''' table is already in here.
    ''' </summary>
    Private Shared _ProcessedDataLoads As New FixedSizedQueue(Of String)(50)

    ''' <summary>
    ''' A ConcurrentQueue that drops its oldest items whenever an Enqueue pushes Count above Size.
    ''' </summary>
    Public Class FixedSizedQueue(Of T)
        Inherits ConcurrentQueue(Of T)

        Private ReadOnly syncObject As New Object

        Public Property Size As Integer

        ''' <summary>
        ''' No check is made on size. A Size of 0 makes every Enqueue remove an item again right
        ''' after adding it.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub

        ''' <summary>
        ''' Overloads hides the base Enqueue only for calls made through this type. A call made
        ''' through a ConcurrentQueue(Of T) reference reaches the base method and does no trimming.
        ''' For example, with Size 50 the 51st item raises Count to 51 and one TryDequeue removes
        ''' the oldest.
        ''' </summary>
        Public Overloads Sub Enqueue(ByVal obj As T)
            MyBase.Enqueue(obj)

            ' The loop checks Count again while holding the lock, so concurrent enqueuers trim one
            ' at a time and stop as soon as the queue is back at Size.
            SyncLock Me.syncObject
                While MyBase.Count > Me.Size
                    Dim outObj As T
                    MyBase.TryDequeue(outObj)
                End While
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Returns True at once if a connection exists and is not Disconnected. Otherwise it tries up
    ''' to 20 times and pauses 2 seconds after each ordinary failure. A missing or invalid token
    ''' (435/436) ends the retries with False, and a token already in use returns False straight
    ''' away.
    ''' </summary>
    Public Shared Function OpenSocketConnection() As Boolean
        Dim success As Boolean = False

        Dim i As Integer = 0
        If _Connection Is Nothing OrElse _Connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected Then
            ' The worst case is 20 attempts, each waiting up to 2 minutes for the start plus a
            ' 2-second pause.
            Do While Not success AndAlso i < 20
                i = i + 1

                Try
                    ' Each attempt builds a fresh connection and proxy, so the handlers below are
                    ' registered again on every retry.
                    _Connection = New HubConnection(Configuration.RegionWsUrl)
                    Configuration.ApplyProxySettings(_Connection)

                    _Hub = _Connection.CreateHubProxy("dataloaderhub")

                    ' Every handler except ConnectionCheck is an *Async wrapper that only
                    ' schedules the work, so the callback returns at once and the work runs away
                    ' from the connection's message thread.
                    _Hub.On(Of Guid)("LoadData", AddressOf LoadDataAsync)
                    _Hub.On(Of Guid)("GetServers", AddressOf GetServersAsync)
                    _Hub.On(Of Guid)("GetDatabases", AddressOf GetDatabasesAsync)
                    _Hub.On(Of Guid)("TestConnection", AddressOf TestConnectionAsync)
                    _Hub.On(Of Guid)("PreviewData", AddressOf PreviewDataAsync)
                    ' Update carries no argument, so it uses the untyped On overload.
                    _Hub.On("Update", AddressOf UpdateAsync)
                    _Hub.On(Of Guid)("Status", AddressOf GetStatusAsync)

                    _Hub.On(Of Guid)("GetTables", AddressOf GetTablesAsync)
                    _Hub.On(Of Guid)("GetTableColumns", AddressOf GetTableColumnsAsync)
                    _Hub.On(Of Guid)("GetLog", AddressOf GetLogAsync)
                    _Hub.On(Of Guid)("GetSystemLog", AddressOf GetSystemLogAsync)
                    _Hub.On(Of Guid)("GetTaskLog", AddressOf GetTaskLogAsync)
                    ' Unlike the others, ConnectionCheck runs inline, because it only stamps a
                    ' time and sends one short callback.
                    _Hub.On(Of String)("ConnectionCheck", AddressOf ConnectionCheck)
                    _Hub.On(Of SingleSignOnInfo)("SingleSignOn", AddressOf SingleSignOnAsync)
                    ' The hub sends the task id as an Integer. AbortTaskAsync widens it to Long.
                    _Hub.On(Of Integer)("AbortTask", AddressOf AbortTaskAsync)

                    _Hub.On(Of Guid)("AddSecondaryTokenFromAdminAPI", AddressOf AddSecondaryTokenFromAdminAPIAsync)
                    _Hub.On(Of Guid)("RemoveSecondaryTokenFromAdminAPI", AddressOf RemoveSecondaryTokenFromAdminAPIAsync)
                    _Hub.On(Of Guid)("ListSecondaryTokens", AddressOf ListSecondaryTokensFromAdminAPIAsync)

                    ' Both locals belong to this attempt and are captured by the closure, so each
                    ' connection's Closed handler logs and signals only the first time the event
                    ' is raised.
                    Dim hasConnectionClosed As Boolean = False
                    Dim hubConnectionLock As New Object
                    AddHandler _Connection.Closed,
                        Sub()
                            SyncLock hubConnectionLock
                                If hasConnectionClosed Then
                                    Return
                                Else
                                    hasConnectionClosed = True
                                End If
                            End SyncLock
                            LogWindowsEvent("Disconnected from TalvoLio endpoint.", , EventLogEntryType.Information)
                            ' Signals _MainLoopWait, if it exists, so that whatever waits on it
                            ' wakes after a disconnect.
                            If _MainLoopWait IsNot Nothing Then _MainLoopWait.Set()
                        End Sub

                    'Configure the timeout before starting the connection.
                    LogWindowsEvent("Connecting to TalvoLio endpoint (" & Configuration.RegionWsUrl & ")...", , EventLogEntryType.Information)
                    ' The transport timeout and the Wait below both allow 2 minutes.
                    _Connection.TransportConnectTimeout = TimeSpan.FromMinutes(2)
                    ' Wait returns False on timeout rather than throwing. The thrown
                    ' TimeoutException sends this attempt through the Catch, which logs, stops the
                    ' connection, pauses and retries.
                    If Not _Connection.Start().Wait(TimeSpan.FromMinutes(2)) Then
                        Throw New TimeoutException("Could not connect to TalvoLio endpoint in a timely fashion.")
                    Else
                        ' Resets the check timestamp so the interval since the last
                        ' ConnectionCheck is measured from this new connection.
                        _LastConnectionCheckReceived = DateTimeOffset.Now
                        ' Registration needs the started connection, because it sends
                        ' _Connection.ConnectionId. A non-zero reply arrives here as a
                        ' TalvoLioException carrying that code.
                        success = RegisterConnectionWithDataLoader(MachineInfo.CurrentToken)

                        If success Then
                            LogWindowsEvent("Connection ID: " & _Connection.ConnectionId & ".", , EventLogEntryType.Information)
                            LogWindowsEvent("Data Loader is now ready and listening.", , EventLogEntryType.Information)
                        End If
                    End If
                Catch exc As Exception
                    ' Ensures a failed attempt is never counted as success, whichever branch below
                    ' runs.
                    success = False

                    ' The service answers a missing or invalid token with HTTP 435/436, which
                    ' AdvancedHttpWebRequest raises as a WebException carrying the response.
                    Dim exFault As WebException = TryCast(exc, WebException)
                    ' The If guard lets non-web exceptions, and web exceptions with no HTTP
                    ' response, fall through to the other branches.
                    Dim exFaultResponse As HttpWebResponse = If(exFault Is Nothing, Nothing, TryCast(exFault.Response, HttpWebResponse))
                    If exFaultResponse IsNot Nothing Then
                        ' Only 435 and 436 mark the token invalid and stop the retries. Code 437
                        ' and every other status are logged and retried.
                        Select Case exFaultResponse.StatusCode
                            Case CType(435, HttpStatusCode)
                                LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint. The Security Token was missing.", exFault, EventLogEntryType.Error)
                                MachineInfo.SetTokenValidFlag(False)
                                ' Exit Do leaves the loop with success False, so the function
                                ' returns False without the 2-second pause.
                                Exit Do
                            Case CType(436, HttpStatusCode)
                                LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint. The Security Token was invalid.", exFault, EventLogEntryType.Error)
                                MachineInfo.SetTokenValidFlag(False)
                                Exit Do
                            Case CType(437, HttpStatusCode)
                                LogWindowsEvent("An unknown error occurred connecting to the TalvoLio endpoint.", exFault, EventLogEntryType.Error)
                            Case Else
                                LogWindowsEvent("An unknown error occurred connecting to the TalvoLio endpoint.", exFault, EventLogEntryType.Error)
                        End Select
                    ElseIf TypeOf exc Is TalvoLioException Then
                        Select Case DirectCast(exc, TalvoLioException).ErrorCode

                            ' A token already used by another loader fails at once with False, and
                            ' no further attempt is made.
                            Case Enums.ErrorCodes.DataLoader.SecurityTokenAlreadyUsed
                                LogWindowsEvent("Security token is already used by another DataLoader.", , EventLogEntryType.Error)
                                MachineInfo.SetTokenValidFlag(False)
                                Return False

                            Case Else
                                LogWindowsEvent(exc.Message, exc, EventLogEntryType.Error)
                        End Select
                    Else
                        LogWindowsEvent("An error occurred connecting to the TalvoLio endpoint.", exc, EventLogEntryType.Error)
                    End If
                    ' Stops the half-open connection before the next attempt replaces _Connection.
                    ' Any failure while stopping is ignored so the retry still happens.
                    Try
                        If _Connection.State <> Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected Then _Connection.Stop()
                    Catch exc_stop As Exception
                    End Try
                    ' Pauses 2 seconds so retries do not hammer the endpoint.
                    Threading.Thread.Sleep(2000)
                End Try
            Loop
        Else
            ' The connection is already up or still connecting, so registration is not done again.
            Return True
        End If

        If success Then Return True

        Return False
    End Function

    ''' <summary>
    ''' A blank token returns True without any request, so OpenSocketConnection counts an
    ''' unregistered connection as success. For the primary token, a non-zero reply or any error is
    ''' thrown. For a secondary token, both are logged and give False.
    ''' </summary>
    Public Shared Function RegisterConnectionWithDataLoader(ByVal token As String, Optional ByVal tokenIsSecondary As Boolean = False) As Boolean
        If String.IsNullOrWhiteSpace(token) Then
            'Only register if we have a token
            Return True
        End If

        Dim startupInfo As New DataLoaderStartupInformation
        startupInfo.SecurityToken = token
        ' The current secondary tokens go along with the primary, so one call registers them all.
        startupInfo.SecondarySecurityTokens = MachineInfo.GetSecondaryTokens()
        ' The machine name is URL-encoded before it goes into the JSON body.
        startupInfo.MachineName = HttpUtility.UrlEncode(My.Computer.Name)
        startupInfo.MachineId = MachineInfo.GetMachineId()
        startupInfo.OSFullName = My.Computer.Info.OSFullName
        startupInfo.OSPlatform = My.Computer.Info.OSPlatform
        startupInfo.OSVersion = My.Computer.Info.OSVersion
        startupInfo.TotalPhysicalMemory = My.Computer.Info.TotalPhysicalMemory
        startupInfo.InstalledUICulture = My.Computer.Info.InstalledUICulture.EnglishName
        startupInfo.Is64BitOperatingSystem = Environment.Is64BitOperatingSystem.ToString
        startupInfo.Version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString()
        startupInfo.InstallationFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        startupInfo.IsPortable = PortableSettings.IsPortable
        ' Reads the ConnectionId of the current connection, so _Connection must already be
        ' assigned and started.
        startupInfo.ConnectionId = _Connection.ConnectionId

        Try
            ' The request is built as GET and switched to POST below. The body is the serialized
            ' startup info wrapped in a single "content" property.
            Dim registration As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/UpdateStartupInformation", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(registration.Base)
            registration.Method = "POST"
            registration.SetContent("application/json", New JavaScriptSerializer().Serialize(New With {.content = startupInfo}))
            ' The endpoint's reply is read as an integer status code.
            Dim registrationResponse = registration.GetResponseAs(Of Integer)()

            ' 0 means success. Any other value for the primary token is thrown as a
            ' TalvoLioException with that value as its code, and the caller acts on the code.
            If registrationResponse = 0 Then
                LogWindowsEvent("Registered successfully. Token" & If(tokenIsSecondary, " (secondary)", "") & ": " & token & ".", , EventLogEntryType.Information)
                ' The secondary tokens' own results are not reported back here, so the log only
                ' says they were attempted.
                If Not tokenIsSecondary AndAlso startupInfo.SecondarySecurityTokens IsNot Nothing AndAlso startupInfo.SecondarySecurityTokens.Count > 0 Then LogWindowsEvent("Attempted to register secondary tokens. Check Application Logs or Secondary Tokens Status via API for more information.", , EventLogEntryType.Information)
                Return True
            Else
                If tokenIsSecondary Then
                    LogWindowsEvent("Unable to register token (secondary): " & token & ".", , EventLogEntryType.Error)
                    Return False
                Else
                    ' This Throw happens inside the Try, so the Catch below catches it and,
                    ' because the token is primary, rethrows it unchanged to OpenSocketConnection.
                    Throw New TalvoLioException(registrationResponse, Nothing)
                End If
            End If
        Catch exc As Exception
            If tokenIsSecondary Then
                LogWindowsEvent("Unable to register token (secondary): " & token & ".", , EventLogEntryType.Error)
                Return False
            Else
                ' Rethrows with the original stack, so OpenSocketConnection can tell WebException
                ' from TalvoLioException.
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' Never throws. It returns True for a blank token or a 0 reply, and False for any other reply
    ''' or any error. The log text always labels the token as secondary.
    ''' </summary>
    Public Shared Function UnregisterConnectionWithDataLoader(ByVal token As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then
            'Only unregister if we have a token
            Return True
        End If

        Try
            Dim execute As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/Unregister", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(execute.Base)
            execute.Method = "POST"
            ' The body wraps the bare token string in a "content" property.
            execute.SetContent("application/json", New JavaScriptSerializer().Serialize(New With {.content = token}))
            Dim response = execute.GetResponseAs(Of Integer)()

            If response = 0 Then
                LogWindowsEvent("Unregistered successfully. Token (secondary): " & token & ".", , EventLogEntryType.Information)
                Return True
            Else
                LogWindowsEvent("Unable to to unregister token (secondary): " & token & ".", , EventLogEntryType.Error)
                Return False
            End If
        Catch exc As Exception
            LogWindowsEvent("Unable to to unregister token (secondary): " & token & ".", , EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the hub call on a new thread and returns without waiting.
    ''' </summary>
    Public Shared Sub NotifyShutdown()
        Dim startThread As New System.Threading.Thread(
            Sub()
                ' Invoke returns a Task that is not waited on, so this thread sends the request
                ' but does not wait for a reply.
                If _Hub IsNot Nothing Then _Hub.Invoke("NotifyShutdown")
            End Sub)

        startThread.Start()
    End Sub

    ''' <summary>
    ''' Starts the same hub call on the caller's thread. The returned Task is not waited on here
    ''' either.
    ''' </summary>
    Public Shared Sub NotifyShutdownSync()
        If _Hub IsNot Nothing Then _Hub.Invoke("NotifyShutdown")
    End Sub

#Region "Callable Functions"
    ''' <summary>
    ''' Marks an update as pending and runs it at once only when no data load is running. Otherwise
    ''' the Finally in LoadData runs it when the last running load ends.
    ''' </summary>
    Private Shared Sub Update()
        _MustUpdate = True

        If Interlocked.Read(_ProcessesRunning) <= 0 Then
            Core.Update()
        End If
    End Sub

    ''' <summary>
    ''' The token to add arrives in the request's AuthPassword field. The callback echoes the
    ''' connection and hub request ids so the endpoint can match the answer to its request.
    ''' </summary>
    Private Shared Sub AddSecondaryTokenFromAdminAPI(ByVal pRequestGuid As Guid)
        Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            MachineInfo.AddSecondaryToken(requestInfo.AuthPassword)
            ' The callback is sent only after the token store accepted the change, so an error in
            ' AddSecondaryToken skips it.
            WebServiceRequest("DataLoader/AddSecondaryTokenCallback", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.SignalRConnectionId, requestInfo.TalvoLioHubRequestId})
        Catch exc As Exception
            ' A failure is logged both to the endpoint's log, under the request's session key, and
            ' to the Windows event log.
            Logging.Server.AddLogEntry(requestInfo.TalvoLioSessionKey, "Error adding secondary token to DataLoader.", exc, LogSeverity.Error)
            LogWindowsEvent("AddSecondaryTokenFromAdminAPI result was not sent to TalvoLio.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    Private Shared Sub RemoveSecondaryTokenFromAdminAPI(ByVal pRequestGuid As Guid)
        Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            ' The token to remove comes from AuthPassword too, and the callback is sent only if
            ' removal did not throw.
            MachineInfo.RemoveSecondaryToken(requestInfo.AuthPassword)
            WebServiceRequest("DataLoader/RemoveSecondaryTokenCallback", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.SignalRConnectionId, requestInfo.TalvoLioHubRequestId})
        Catch exc As Exception
            Logging.Server.AddLogEntry(requestInfo.TalvoLioSessionKey, "Error removing secondary token to DataLoader.", exc, LogSeverity.Error)
            LogWindowsEvent("RemoveSecondaryTokenFromAdminAPI result was not sent to TalvoLio.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    Private Shared Sub ListSecondaryTokensFromAdminAPI(ByVal pRequestGuid As Guid)
        Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            ' The token list is read at the time the callback is built and sent in its
            ' SecondaryTokens field.
            WebServiceRequest("DataLoader/ListSecondaryTokensCallback", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.SignalRConnectionId, requestInfo.TalvoLioHubRequestId, .SecondaryTokens = MachineInfo.GetSecondaryTokens()})
        Catch exc As Exception
            Logging.Server.AddLogEntry(requestInfo.TalvoLioSessionKey, "Error listing secondary tokens of DataLoader.", exc, LogSeverity.Error)
            LogWindowsEvent("ListSecondaryTokensFromAdminAPI result was not sent to TalvoLio.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reports token validity, file version and the live count of running loads. The count is read
    ''' without Interlocked, so it can change while being sent.
    ''' </summary>
    Private Shared Sub GetStatus(ByVal pRequestGuid As Guid)
        Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

        Try
            WebServiceRequest("DataLoader/GetStatusCallback", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .IsTokenValid = MachineInfo.IsTokenValid(), .Version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString(), .ProcessesRunning = _ProcessesRunning})
        Catch exc As Exception
            Logging.Server.AddLogEntry(requestInfo.TalvoLioSessionKey, "Error sending status of DataLoader.", exc, LogSeverity.Error)
            LogWindowsEvent("GetStatus result was not sent to TalvoLio.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in order: refuse while updating, refuse on a bad token, acknowledge, drop a
    ''' duplicate, then count, track and run the load. Each refusal returns before the counter is
    ''' touched, so only real loads affect the pending update.
    ''' </summary>
    Private Shared Sub LoadData(ByVal pRequestGuid As Guid)
        Try

            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            'Verify if we are updating
            If _Updating Then
                Try
                    WebServiceRequest("DataLoader/ReportFailure", "POST", requestInfo.TalvoLioSessionKey,
                                      pContent:=New With {requestInfo.JobWorkerTaskRecId, .Message = "DataLoader is currently auto-updating. Please try again in a minute.", .ErrorCode = Enums.ErrorCodes.DataLoader.CannotProcessDataBecauseAutoUpdating, .Details = Nothing})
                Catch exc As Exception
                    LogWindowsEvent("Error sending updating status.", exc, EventLogEntryType.Error)
                End Try
                Exit Sub
            End If

            'Check the token
            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/ReportFailure", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.JobWorkerTaskRecId, .Message = "DataLoader security token is not valid.", .ErrorCode = Enums.ErrorCodes.DataLoader.TokenIsNotValid, .Details = Nothing})
                Catch exc As Exception
                    LogWindowsEvent("Error sending invalid token status.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Try
                ' The load is acknowledged before any work starts. If the acknowledgement cannot
                ' be sent, the load is abandoned.
                WebServiceRequest("DataLoader/AcknowledgeDataLoad", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.SignalRConnectionId, requestInfo.TalvoLioHubRequestId})
            Catch exc As Exception
                LogWindowsEvent("Error sending AcknowledgeDataLoad.", exc, EventLogEntryType.Error)
                Exit Sub
            End Try
            ' Duplicate loads are dropped after the acknowledgement, so a repeat is still
            ' acknowledged but not run. For example, a second request for a table that is among
            ' the last 50 loaded does nothing.
            If _ProcessedDataLoads.Contains(requestInfo.DataLoadTable) Then Exit Sub
            _ProcessedDataLoads.Enqueue(requestInfo.DataLoadTable)
            ' The counter goes up before the loader is created, so an Update arriving now is
            ' deferred until this load ends.
            Interlocked.Increment(_ProcessesRunning)
            ' This flag means the Finally removes only the entry this call added. If Add throws
            ' because another running load has the same JobWorkerTaskRecId, that load's entry is
            ' left alone.
            Dim added As Boolean = False
            Try
                Dim dataLoaderObj = New DataLoader(requestInfo)
                Logging.Client.AddLogEntry(requestInfo, dataLoaderObj.UniqueKey)
                SyncLock _DataLoaders
                    _DataLoaders.Add(requestInfo.JobWorkerTaskRecId, dataLoaderObj)
                End SyncLock
                added = True
                ' Blocks this task until the load ends. Meanwhile AbortTask can find the loader
                ' through _DataLoaders.
                Dim dataLoaderResult As DataLoaderResult = dataLoaderObj.LoadData()
                Logging.Client.UpdateLogEntry(dataLoaderObj.UniqueKey, dataLoaderResult)
            Finally
                ' For example, with two loads running, an Update sets _MustUpdate and waits. The
                ' first load to finish brings the count to 1 and nothing happens, and the second
                ' brings it to 0 and runs Core.Update before its own entry is removed.
                Interlocked.Decrement(_ProcessesRunning)
                If _MustUpdate AndAlso Interlocked.Read(_ProcessesRunning) <= 0 Then
                    Core.Update()
                End If
                If added Then
                    SyncLock _DataLoaders
                        _DataLoaders.Remove(requestInfo.JobWorkerTaskRecId)
                    End SyncLock
                End If
            End Try
        Catch exc As Exception
            LogWindowsEvent("Error loading data.", exc, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' The browse and log handlers below share one pattern: fetch the request by GUID, and on a bad
    ''' token post the callback with an error message, wake the main loop and stop the connection.
    ''' Otherwise a new DataLoader does the work, and nothing in this method sends its result.
    ''' </summary>
    Private Shared Sub GetServers(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetServersCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid.", .Servers = Nothing})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetServers()
        Catch exc As Exception
            LogWindowsEvent("Error getting servers.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for databases. The error callback carries a null Databases list.
    ''' </summary>
    Private Shared Sub GetDatabases(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetDatabasesCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid.", .Databases = Nothing})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetDatabases()
        Catch exc As Exception
            LogWindowsEvent("Error getting databases.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for connection tests. The error reply holds only the session key, request id
    ''' and message.
    ''' </summary>
    Private Shared Sub TestConnection(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/TestDataConnectionCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.TestConnection()
        Catch exc As Exception
            LogWindowsEvent("Error testing connection.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, except that a token failure posts to a separate preview error callback rather
    ''' than the normal result endpoint.
    ''' </summary>
    Private Shared Sub PreviewData(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/PreviewDataErrorCallback", "POST", requestInfo.TalvoLioSessionKey, pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetDataPreview()
        Catch exc As Exception
            LogWindowsEvent("Error getting a preview.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for listing tables.
    ''' </summary>
    Private Shared Sub GetTables(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetTablesCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetTables()
        Catch exc As Exception
            LogWindowsEvent("Error getting tables.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for listing a table's columns.
    ''' </summary>
    Private Shared Sub GetTableColumns(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetTableColumnsCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetTableColumns()
        Catch exc As Exception
            LogWindowsEvent("Error getting columns.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for the loader's own logs.
    ''' </summary>
    Private Shared Sub GetLog(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetLogCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetLogs()
        Catch exc As Exception
            LogWindowsEvent("Error getting logs.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for system logs.
    ''' </summary>
    Private Shared Sub GetSystemLog(ByVal pRequestGuid As Guid)
        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                Try
                    WebServiceRequest("DataLoader/GetSystemLogCallback", "POST", requestInfo.TalvoLioSessionKey,
                                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, .ErrorMessage = "DataLoader security token is not valid."})
                Catch exc As Exception
                    LogWindowsEvent("Error sending result.", exc, EventLogEntryType.Error)
                End Try
                If _MainLoopWait IsNot Nothing Then
                    _MainLoopWait.Set()
                End If
                _Connection.Stop()
                Exit Sub
            End If
            Dim dataLoaderObj = New DataLoader(requestInfo)
            dataLoaderObj.GetSystemLogs()
        Catch exc As Exception
            LogWindowsEvent("Error getting system logs.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other browse handlers, this one always posts a reply. On a bad token the
    ''' connection is stopped in the Finally, so the reply goes out before the connection closes.
    ''' </summary>
    Private Shared Sub GetTaskLog(ByVal pRequestGuid As Guid)
        Dim cleanUp As Boolean = False

        Try
            Dim requestInfo As DataLoadInfo = GetTemporaryRequestDataLoadInfo(pRequestGuid)

            Dim json As String
            If Not MachineInfo.HasToken OrElse Not MachineInfo.IsTokenValid Then
                'Security token is invalid, end the connection with the client.
                json = "DataLoader security token is not valid."
                cleanUp = True
            Else
                Dim _DataLoader As DataLoader = Nothing
                'Find correct DataLoader
                Dim found As Boolean
                SyncLock _DataLoaders
                    ' Only a load that is still running can answer. A finished or unknown task
                    ' gets the "not found" text instead.
                    found = _DataLoaders.TryGetValue(requestInfo.JobWorkerTaskRecId, _DataLoader)
                End SyncLock
                If found Then

                    json = _DataLoader.GetTaskLog()

                Else
                    json = "Task has not been found."
                End If
            End If

            ' The log text is serialized to a JSON string literal, quoted and escaped, and that
            ' string then becomes the json field of the callback body. The limit is raised because
            ' the default MaxJsonLength is about 2 million characters.
            Dim serializer As New JavaScriptSerializer()
            serializer.MaxJsonLength = Int32.MaxValue
            json = serializer.Serialize(json)

            WebServiceRequest("DataLoader/GetTaskLogCallback", "POST", requestInfo.TalvoLioSessionKey,
                  pContent:=New With {requestInfo.TalvoLioSessionKey, requestInfo.TalvoLioHubRequestId, requestInfo.SignalRConnectionId, json})
        Catch exc As Exception
            LogWindowsEvent("Error getting task logs.", exc, EventLogEntryType.Error)
        Finally
            ' Runs even if fetching the request or sending the callback failed, so a bad token
            ' always wakes the main loop and stops the connection.
            If cleanUp Then
                If _MainLoopWait IsNot Nothing Then _MainLoopWait.Set()
                _Connection.Stop()
            End If
        End Try
    End Sub
#End Region

#Region "Non-Callable Functions"
    ''' <summary>
    ''' Builds the URL from the region base and the relative path, sets authorization for any
    ''' non-empty key, and sends the content as JSON or, with no content, an empty body. The literal
    ''' "nosessionkey" that some callers pass is non-empty, so it is still set as the authorization.
    ''' Send's reply is not read here.
    ''' </summary>
    Private Shared Sub WebServiceRequest(pRelativePath As String, pMethod As String, pSessionKey As String, Optional pContent As Object = Nothing)
        Dim request As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/" & pRelativePath, "GET", "gzip, deflate")
        Configuration.ApplyProxySettings(request.Base)

        If Not String.IsNullOrEmpty(pSessionKey) Then
            request.SetAuthorization(pSessionKey)
        End If

        request.Method = pMethod

        If pContent IsNot Nothing Then
            request.SetContent("application/json", New JavaScriptSerializer().Serialize(pContent))
        Else
            ' Without content, ContentLength is set to 0 so the POST still declares an empty body.
            request.Base.ContentLength = 0
        End If

        request.Send()
    End Sub

    ''' <summary>
    ''' The time is stamped first, so a check counts as received even if the reply fails. An empty
    ''' callback id means nothing is sent back.
    ''' </summary>
    Private Shared Sub ConnectionCheck(callbackConnectionId As String)
        _LastConnectionCheckReceived = DateTimeOffset.Now

        Try
            If Not String.IsNullOrEmpty(callbackConnectionId) Then
                ' Sends both ids so the endpoint can pair the checker's connection with this one.
                WebServiceRequest("DataLoader/ConnectionCheckCallback", "POST", "nosessionkey", pContent:=New With {callbackConnectionId, _Connection.ConnectionId})
            End If
        Catch exc As Exception
            LogWindowsEvent("Error while sending ConnectionCheckCallback.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The outer Catch covers authentication errors, and the inner one covers only the failure to
    ''' send the result. The result goes back with the login connection id and this machine's id.
    ''' </summary>
    Private Shared Sub SingleSignOn(pSingleSignOnInfo As SingleSignOnInfo)
        Try
            Dim result As SingleSignOnResult = DataLoaderServiceCore.SingleSignOn.AuthenticateUser(pSingleSignOnInfo)
            Try
                WebServiceRequest("DataLoader/SingleSignOnCallback", "POST", "nosessionkey", pContent:=New With {pSingleSignOnInfo.LoginHubConnectionId, result, .MachineId = MachineInfo.GetMachineId()})
            Catch exc As Exception
                LogWindowsEvent("SingleSignOn result was not sent to TalvoLio.", exc, EventLogEntryType.Error)
            End Try
        Catch exc As Exception
            LogWindowsEvent("Error using Single SignOn.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A running load is asked to abort. If no load is found, the endpoint is told the load already
    ''' ended, with the TaskAborted code. The current hub ConnectionId is passed as the session key.
    ''' </summary>
    Private Shared Sub AbortTask(pJobWorkerTaskRecId As Long)
        Try
            Dim _DataLoader As DataLoader = Nothing

            'Find correct DataLoader
            Dim found As Boolean
            SyncLock _DataLoaders
                found = _DataLoaders.TryGetValue(pJobWorkerTaskRecId, _DataLoader)
            End SyncLock
            If found Then
                _DataLoader.AbortTask()
            Else
                Try
                    WebServiceRequest("DataLoader/ReportFailure", "POST", _Connection.ConnectionId,
                          pContent:=New With {.JobWorkerTaskRecId = pJobWorkerTaskRecId, .Message = "Data load already ended.", .ErrorCode = Enums.ErrorCodes.TaskAborted})
                Catch exc As Exception
                    Logging.Server.AddLogEntry("nosessionkey", "An error occurred reporting the failure of the DataLoader process.", exc, Enums.LogSeverity.Error)
                End Try

            End If
        Catch exc As Exception
            LogWindowsEvent("Error aborting a task.", exc, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Hub messages carry only a GUID. The full request details are fetched from the endpoint by a
    ''' GET with an empty body. Errors propagate to the caller, and each handler's Try decides how
    ''' far they go.
    ''' </summary>
    Private Shared Function GetTemporaryRequestDataLoadInfo(ByVal pRequestGuid As Guid) As DataLoadInfo
        Dim request As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/TemporaryRequest/" & pRequestGuid.ToString(), "GET", "gzip, deflate")
        Configuration.ApplyProxySettings(request.Base)
        request.Base.ContentLength = 0

        Return request.GetResponseAs(Of DataLoadInfo)()
    End Function

    ''' <summary>
    ''' LongRunning hints that the task should get its own thread rather than a pool thread, since
    ''' loads can block for a long time. Nothing waits on the task or observes it afterwards.
    ''' </summary>
    Private Shared Sub AsyncAction(ByVal action As System.Action)
        Dim t = New Task(action, TaskCreationOptions.LongRunning)
        t.Start()
    End Sub

    ''' <summary>
    ''' The argument travels as the task's state object, and each wrapper below casts it back to its
    ''' own type.
    ''' </summary>
    Private Shared Sub AsyncAction(ByVal action As System.Action(Of Object), ByVal state As Object)
        Dim t = New Task(action, state, TaskCreationOptions.LongRunning)
        t.Start()
    End Sub

    ''' <summary>
    ''' Each wrapper below only hands its argument to AsyncAction, so the hub callback returns at
    ''' once.
    ''' </summary>
    Private Shared Sub LoadDataAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) LoadData(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetServersAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetServers(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetDatabasesAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetDatabases(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub TestConnectionAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) TestConnection(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub PreviewDataAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) PreviewData(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    ''' <summary>
    ''' Update takes no argument, so it uses the stateless overload.
    ''' </summary>
    Private Shared Sub UpdateAsync()
        AsyncAction(New System.Action(AddressOf Update))
    End Sub

    Private Shared Sub GetStatusAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetStatus(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetTablesAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetTables(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetTableColumnsAsync(pRequestGuid As Guid)

        AsyncAction(Sub(state) GetTableColumns(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetLogAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetLog(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetSystemLogAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetSystemLog(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub GetTaskLogAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) GetTaskLog(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    ''' <summary>
    ''' The sign-on info object is passed as state and cast back before use.
    ''' </summary>
    Private Shared Sub SingleSignOnAsync(info As SingleSignOnInfo)
        AsyncAction(Sub(state) SingleSignOn(DirectCast(state, SingleSignOnInfo)), info)
    End Sub

    ''' <summary>
    ''' The Integer sent by the hub is boxed as state and widened to Long by CLng for AbortTask.
    ''' </summary>
    Private Shared Sub AbortTaskAsync(recid As Integer)
        AsyncAction(Sub(state) AbortTask(CLng(state)), recid)
    End Sub

    ''' <summary>
    ''' Secondary-token additions run on their own task like every other request.
    ''' </summary>
    Private Shared Sub AddSecondaryTokenFromAdminAPIAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) AddSecondaryTokenFromAdminAPI(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    Private Shared Sub RemoveSecondaryTokenFromAdminAPIAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) RemoveSecondaryTokenFromAdminAPI(DirectCast(state, Guid)), pRequestGuid)
    End Sub

    ''' <summary>
    ''' Lists the secondary tokens on a separate task as well.
    ''' </summary>
    Private Shared Sub ListSecondaryTokensFromAdminAPIAsync(pRequestGuid As Guid)
        AsyncAction(Sub(state) ListSecondaryTokensFromAdminAPI(DirectCast(state, Guid)), pRequestGuid)
    End Sub
#End Region
End Class
End Namespace
