Imports System.Net
Imports System.Timers
Imports System.Threading
Imports Dornetor.WebRequests
Imports System.IO
Imports System.Net.Security
Imports System.Web
Imports System.Security.Cryptography.X509Certificates

Namespace Dornetor.DataLoader
    Public Class Core
        ''' <summary>
        ''' Every watcher calls Set to release RunService from WaitOne, which stops the timers and
        ''' loops back to reconnect. The event resets itself after releasing the one waiter.
        ''' </summary>
        Public Shared _MainLoopWait As AutoResetEvent
        Private Shared _LastTokenSeenInRegistry As String
        Private Shared _LastSecondaryTokensSeenInRegistry As String
        Private Shared _SecondaryTokensChangeCheckTimer As System.Threading.Timer
        Private Const _SecondaryTokensChangeCheckTimerInterval As Integer = 1000
        Public Shared _MustUpdate As Boolean = False
        Public Shared _Updating As Boolean = False
        Public Shared _ProcessesRunning As Long = 0
        Private Shared _IsSecondaryTokensChangeCheckTimerEnabled As Boolean = False

        Public Shared Sub RunService()
            Try
                ' Enable certain security protocols.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                ' Write to event log
                Dim version As String = "unknown"
                version = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString
                LogWindowsEvent("DataLoader is starting (version " & version & ").", Nothing, EventLogEntryType.Information)

                ' Attempt to set the machine ID
                MachineInfo.SetMachineId()

                ' Set the value of the token valid flag
                MachineInfo.SetTokenValidFlag(True)

                ' Clean up TMP folder
                PerformInstallCleanup()

                ' Attempt to set a default WS URL if not already set
                If String.IsNullOrEmpty(Configuration.WsUrl) Then
                    Configuration.WsUrl = "https://ws.service.example"
                End If
                If String.IsNullOrEmpty(Configuration.RegionWsUrl) Then
                    ' If no regional URL is set, the global URL is used.
                    Configuration.RegionWsUrl = Configuration.WsUrl
                End If

                ' Check auto-update immediately
                CheckAutoUpdate()

                ' Initialize the event for this wait
                _MainLoopWait = New AutoResetEvent(False)

                ' Initialize a one-hour timer used to periodically check if the token is still valid
                Dim tokenValidityTimeChecker As New System.Timers.Timer(3600000)

                ' If the token is no longer valid, we should disconnect and wait for a valid token
                AddHandler tokenValidityTimeChecker.Elapsed, Sub() CheckTokenValidity()

                ' Initialize a one-second timer used to periodically check if the token has changed
                Dim tokenChangeChecker As New System.Timers.Timer(1000)

                ' If the token has changed, we should disconnect and wait for the appropriate service
                AddHandler tokenChangeChecker.Elapsed, Sub() CheckTokenChange()

                ' array of tokens to monitor and their status
                _LastSecondaryTokensSeenInRegistry = String.Join(";", MachineInfo.GetSecondaryTokens())
                ' The timer is created before the loop and fires from the start, but it does no
                ' work until the flag is enabled after a connection.
                _SecondaryTokensChangeCheckTimer = New System.Threading.Timer(AddressOf CheckSecondaryTokensChange, Nothing, _SecondaryTokensChangeCheckTimerInterval, -1)

                ' Initialize a one-hour timer used to periodically check if a new version of DataLoader is available
                Dim autoUpdateChecker As New System.Timers.Timer(3600000)

                ' If a newer version has been found, initiate the update process
                AddHandler autoUpdateChecker.Elapsed, Sub() CheckAutoUpdate()
                autoUpdateChecker.Start()

                ' Initialize a 3 minute timer to close the socket if it's open but we didn't receive a check in a while
                Dim checkConnectionTimer As New System.Timers.Timer(180000)
                AddHandler checkConnectionTimer.Elapsed, Sub() KeepConnectionAlive()

                ' The update check runs on each pass, in addition to the hourly timer. Update
                ' waits for the updater to exit, so this loop is blocked for that long.
                While True
                    ' Check for a newer version
                    CheckAutoUpdate()

                    'If no token, check every 3 seconds
                    While (Not MachineInfo.HasToken() OrElse Not MachineInfo.GetTokenValidFlag() OrElse Not MachineInfo.IsTokenValid())
                        'This is the idle loop when DataLoader is waiting for some action
                        Thread.Sleep(3000)
                    End While

                    ' Get the region settings
                    Configuration.UpdateRegionSettings()

                    LogWindowsEvent("Global WS Url: " & Configuration.WsUrl & " ; Regional WS Url: " & Configuration.RegionWsUrl, Nothing, EventLogEntryType.Information)

                    ' Open connection
                    If Socket.OpenSocketConnection() Then
                        ' Starts the 1-hour timer
                        tokenValidityTimeChecker.Start()

                        ' Starts the timer that checks every three minutes the last check we received
                        checkConnectionTimer.Start()

                        ' Starts the one-second timer
                        tokenChangeChecker.Start()

                        ' Enables the secondary tokens check
                        _IsSecondaryTokensChangeCheckTimerEnabled = True

                        ' Reset the wait handle
                        _MainLoopWait.Reset()

                        ' Added to avoid a memory leak when the connection is trying to reconnect
                        _MainLoopWait.WaitOne()

                        ' Stops the 1-hour timer
                        tokenValidityTimeChecker.Stop()

                        ' Stops the timer that checks every three minutes the last check we received
                        checkConnectionTimer.Stop()

                        ' Stops the one-second timer
                        tokenChangeChecker.Stop()

                        ' Turning the flag off freezes the secondary token list until the next
                        ' successful connection.
                        _IsSecondaryTokensChangeCheckTimerEnabled = False

                        ' The running process count is reset on every disconnect, so a count left
                        ' over from the dropped connection cannot hold off an update in
                        ' CheckAutoUpdate.
                        System.Threading.Interlocked.Exchange(_ProcessesRunning, 0)
                    End If
                End While

            Catch ex As Exception
                LogWindowsEvent("An error occurred in DataLoaderService.", ex, EventLogEntryType.[Error])
                ' The error is logged and then rethrown, so the service stops instead of
                ' continuing without a main loop.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs hourly, only while connected. On an invalid or missing token the connection is
        ''' stopped and the main loop goes back to waiting for a valid token.
        ''' </summary>
        Private Shared Sub CheckTokenValidity()
            If Not MachineInfo.HasToken() OrElse Not MachineInfo.IsTokenValid() Then
                LogWindowsEvent("Security token was found not valid - closing connection.", Nothing, EventLogEntryType.Information)

                ' Close socket connection
                DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()

                _MainLoopWait.Set()
            End If
        End Sub

        Private Shared Sub CheckTokenChange()
            ' While nothing has been recorded yet, a tick only records the current token and
            ' returns, so the first token seen never triggers a reconnect.
            If String.IsNullOrEmpty(_LastTokenSeenInRegistry) Then
                _LastTokenSeenInRegistry = MachineInfo.CurrentToken()

                Return
            End If

            If Not String.Equals(MachineInfo.CurrentToken(), _LastTokenSeenInRegistry) Then
                ' the token changed - close the socket connection
                _LastTokenSeenInRegistry = MachineInfo.CurrentToken()
                ' Called before Stop, so it runs while the connection is still open.
                NotifyShutdownSync(False)
                DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()

                _MainLoopWait.Set()
            End If
        End Sub

        ''' <summary>
        ''' Runs on a one-shot timer (period -1) that is recreated after each run, so runs never
        ''' overlap. While disconnected it only reschedules itself and keeps the last seen list, so
        ''' changes made in the meantime are applied after the next connect.
        ''' </summary>
        Private Shared Sub CheckSecondaryTokensChange(ByVal state As Object)
            If _IsSecondaryTokensChangeCheckTimerEnabled Then
                Try
                    ' The joined strings are compared as a whole, so a mere reordering also enters
                    ' this branch, but both Except sets are then empty and nothing is registered
                    ' or unregistered. Example: stored "a;b", registry now b and c: c is
                    ' registered and the string becomes "a;b;c", then a is unregistered and the
                    ' string becomes ";b;c" and then "b;c".
                    If Not String.Equals(String.Join(";", MachineInfo.GetSecondaryTokens()), _LastSecondaryTokensSeenInRegistry) Then
                        ' Splitting can yield empty entries (for example from an empty stored
                        ' string); the Where filters below drop them.
                        Dim previousList As New List(Of String)(_LastSecondaryTokensSeenInRegistry.Split(";"c))
                        Dim newList = MachineInfo.GetSecondaryTokens()

                        ' connects tokens that were added
                        For Each token As String In newList.Except(previousList).Where(Function(X) Not String.IsNullOrEmpty(X))
                            Socket.RegisterConnectionWithDataLoader(token, True)
                            ' The stored string is updated token by token, so if a registration
                            ' throws, only the tokens already handled count as seen; the rest show
                            ' up in the next diff and are retried.
                            _LastSecondaryTokensSeenInRegistry += ";" + token
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Trim(";"c)
                        Next

                        ' disconnect from tokens that are no longer found in the registry
                        For Each token As String In previousList.Except(newList).Where(Function(X) Not String.IsNullOrEmpty(X))
                            Socket.UnregisterConnectionWithDataLoader(token)
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Replace(token, "")
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Replace(";;", ";").Trim(";"c)
                        Next
                    End If

                Catch ex As Exception
                    LogWindowsEvent("An error occurred watching the secondary tokens.", Nothing, EventLogEntryType.Error)
                End Try

            End If
            ' schedule next period
            _SecondaryTokensChangeCheckTimer = New System.Threading.Timer(AddressOf CheckSecondaryTokensChange, Nothing, _SecondaryTokensChangeCheckTimerInterval, -1)
        End Sub

        ''' <summary>
        ''' Runs every three minutes while connected. Each failed test stops the connection and
        ''' releases the main loop so it reconnects.
        ''' </summary>
        Private Shared Sub KeepConnectionAlive()
            If DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[State] <> Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                LogWindowsEvent("Found disconnected from TalvoLio endpoint.", Nothing, EventLogEntryType.Information)
                DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()
                _MainLoopWait.Set()
            Else
                Try
                    ' Check if the connection ID matches
                    Dim request = New AdvancedHttpWebRequest(String.Format("{0}dataloader/{1}/connection/{2}/check", Configuration.RegionWsUrl, MachineInfo.CurrentToken(), DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).ConnectionId), "GET", "gzip, deflate")
                    Configuration.ApplyProxySettings(request.Base)
                    Dim response = request.GetResponseAsText

                    ' The endpoint returns a JSON string, so the quotes are part of the expected
                    ' text.
                    If response <> """OK""" Then
                        LogWindowsEvent("Found connection ID that does not match (" & response & ").", Nothing, EventLogEntryType.Information)

                        ' Close socket connection
                        DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()

                        _MainLoopWait.Set()

                        Return
                    End If
                Catch ex As Exception
                    ' Any failure of the check request is treated like a dead link, and a
                    ' reconnect is forced.
                    LogWindowsEvent("Error checking connection ID.", ex, EventLogEntryType.Information)

                    ' Close socket connection, force it to reconnect
                    DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()

                    _MainLoopWait.Set()

                    Return
                End Try

                ' Check if it's been 10 minutes since the last "Check" message was received
                If DateTimeOffset.Now.Subtract(Socket._LastConnectionCheckReceived) > TimeSpan.FromMinutes(10) Then
                    ' This runs only every three minutes, so a silent link is caught between about
                    ' 10 and 13 minutes after the last check message.
                    LogWindowsEvent("Did not receive a check recently.", Nothing, EventLogEntryType.Information)

                    ' Close socket connection, force it to reconnect
                    DirectCast(Socket._Connection, Microsoft.AspNet.SignalR.Client.Connection).[Stop]()

                    _MainLoopWait.Set()
                End If
            End If
        End Sub

        Private Shared Sub CheckAutoUpdate()
            If Configuration.AutoUpdate Then
                Try
                    ' Check for the latest version number available on the server
                    Dim request As New AdvancedHttpWebRequest(Configuration.WsUrl & "dataloader/version", "GET", "gzip, deflate")
                    Configuration.ApplyProxySettings(request.Base)

                    ' The server answers with a quoted version string. A null response becomes
                    ' Nothing here and hits the empty check below.
                    Dim lVersion As String = request.GetResponseAsText?.Trim(""""c)

                    If String.IsNullOrEmpty(lVersion) Then
                        Throw New Dornetor.Exceptions.DornetorException("Empty response from the server.", Nothing)
                    End If

                    ' Compare the version numbers
                    Dim lServerVersion As New Version(lVersion)
                    ' If either version string is malformed, the Version constructor throws and
                    ' the catch below only logs it.
                    Dim lCurrentVersion As New Version(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion.ToString)

                    If lServerVersion > lCurrentVersion Then
                        ' The flag is set even when the update is postponed because processes are
                        ' still running.
                        _MustUpdate = True
                        ' The version on the server is more current than what we have, trigger the update
                        LogWindowsEvent("Found a newer version on server (" & Configuration.WsUrl & ") (client: " & lCurrentVersion.ToString & "; server: " & lServerVersion.ToString & ").", Nothing, EventLogEntryType.Information)
                        ' Updates only run when no process is running. The count is reset to zero
                        ' when a connection ends.
                        If Interlocked.Read(_ProcessesRunning) <= 0 Then
                            Update()
                        End If
                    End If
                Catch ex As Exception
                    LogWindowsEvent("An error occurred checking for a newer version.", ex, EventLogEntryType.[Error])
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Portable runs write to the console and to the log file, other runs write to the Windows
        ''' event log. Every failure is swallowed, so logging never throws to the caller.
        ''' </summary>
        Public Shared Sub LogWindowsEvent(pMessage As String, pException As Exception, pSeverity As EventLogEntryType)
            Try
                'If the process is portable, we log the event to a file located next to the executable file of the process
                If PortableSettings.IsPortable() Then
                    Dim lLevel As String = ""

                    Select Case pSeverity
                        Case EventLogEntryType.Error
                            lLevel = "error"
                        Case EventLogEntryType.Information
                            lLevel = "information"
                        Case EventLogEntryType.Warning
                            lLevel = "warning"
                    End Select

                    Dim lMessageString As String = pMessage

                    If (Not pException Is Nothing) Then
                        lMessageString = pMessage & " - " & GetFullExceptionErrorMessageString(pException)
                    End If

                    ' Timestamps are written in UTC.
                    Console.WriteLine("[" & DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & " UTC] " & lMessageString)
                    File.AppendAllText(PortableSettings.DATALOADER_LOG_FILE_PATH, "[" & DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss") & " UTC]" & "[" & lLevel & "] " & lMessageString & vbCrLf)
                End If
            Catch ex As Exception
                'Do nothing if the logging fails
            End Try

            If Not PortableSettings.IsPortable() Then
                'else if not portable, we log the event to the windows event logger
                Try
                    Dim lSourceName As String = "TalvoLio DataLoader Service"

                    If Environment.Is64BitProcess Then
                        lSourceName &= " (64-bit)"
                    End If

                    ' Creating an event source needs administrative rights; if that fails, the
                    ' entry is silently dropped.
                    If Not EventLog.SourceExists(lSourceName) Then
                        EventLog.CreateEventSource(lSourceName, "Application")
                    End If

                    Dim lMessageString As String = pMessage

                    If Not pException Is Nothing Then
                        lMessageString &= vbCrLf & vbCrLf & GetFullExceptionErrorMessageString(pException)
                    End If

                    EventLog.WriteEntry(lSourceName, lMessageString, pSeverity)
                Catch ex As Exception
                    'Do nothing if the logging fails
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Walks the whole InnerException chain and appends each exception's text and its Data
        ''' entries, with a blank line between levels.
        ''' </summary>
        Private Shared Function GetFullExceptionErrorMessageString(pException As Exception) As String
            Dim lExceptionString As String = String.Empty
            While Not pException Is Nothing
                lExceptionString &= pException.ToString() & vbCrLf

                If Not pException.Data Is Nothing Then
                    For Each lKey As Object In pException.Data.Keys
                        lExceptionString &= String.Format("- '{0}': '{1}'", lKey, pException.Data(lKey)) & vbCrLf
                    Next
                End If

                lExceptionString &= vbCrLf
                pException = pException.InnerException
            End While

            Return lExceptionString
        End Function

        Private Shared Sub PerformInstallCleanup()
            Dim lBackgroundWorker As New System.ComponentModel.BackgroundWorker()
            AddHandler lBackgroundWorker.DoWork,
                Sub()
                    ' This runs on a worker thread after a 10 second delay so startup is not held
                    ' up. A failed delete is only logged as a warning.
                    System.Threading.Thread.Sleep(10000)
                    Try
                        ' check if the TMP folder is there and delete it in case it's there
                        If Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "_tmp") Then
                            ' Delete the old temp folder
                            Directory.Delete(AppDomain.CurrentDomain.BaseDirectory & "_tmp", True)
                        End If
                    Catch ex As Exception
                        LogWindowsEvent("TMP folder was not deleted.", ex, EventLogEntryType.Warning)
                    End Try
                End Sub

            lBackgroundWorker.RunWorkerAsync()
        End Sub

        Public Shared Sub Update()
            ' This guard stops a second call, from the hourly timer or the main loop, from
            ' starting a second updater while one is running.
            If _Updating Then
                Return
            End If

            _Updating = True

            Try
                Dim lTmpFolderPath = AppDomain.CurrentDomain.BaseDirectory & "_tmp"

                If Directory.Exists(lTmpFolderPath) Then
                    ' Delete the old temp folder
                    Directory.Delete(lTmpFolderPath, True)
                End If

                ' Create the new temp folder
                Directory.CreateDirectory(lTmpFolderPath)

                ' Copy the files in the temp folder
                For Each lFilePath In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
                    ' Only top-level files are copied, and Copy throws if a name already exists,
                    ' which is why the folder is recreated first.
                    File.Copy(lFilePath, AppDomain.CurrentDomain.BaseDirectory & "_tmp" & Path.DirectorySeparatorChar & Path.GetFileName(lFilePath))
                Next

                ' Kick off the update process
                Dim lProcess As New Process()
                lProcess.StartInfo.FileName = "DataLoaderServiceUpdater.exe"
                ' With the default UseShellExecute on .NET Framework, the working directory is
                ' also where the executable is looked up, so the updater starts from the copy in
                ' _tmp.
                lProcess.StartInfo.WorkingDirectory = lTmpFolderPath
                AddHandler lProcess.Exited, Sub() _Updating = False
                lProcess.Start()

                ' This blocks the caller until the updater exits. The Finally block then clears
                ' _Updating.
                lProcess.WaitForExit()
            Catch ex As Exception
                LogWindowsEvent("Error during update.", ex, EventLogEntryType.Error)
            Finally
                _Updating = False
            End Try
        End Sub

        Public Shared Function EscapeJsonQuotes(pString As String) As String
            ' Only double quotes are escaped, for example a"b becomes a\"b.
            Return pString.Replace("""", "\""")
        End Function

        Public Shared Sub NotifyShutdownAsync(byUser As Boolean)
            If byUser Then
                LogWindowsEvent("Application terminated by user.", Nothing, EventLogEntryType.Information)
            Else
                LogWindowsEvent("Application terminated.", Nothing, EventLogEntryType.Information)
            End If

            Socket.NotifyShutdownAsync()
        End Sub

        Public Shared Sub NotifyShutdownSync(byUser As Boolean)
            If byUser Then
                LogWindowsEvent("Application terminated by user.", Nothing, EventLogEntryType.Information)
            Else
                LogWindowsEvent("Application terminated.", Nothing, EventLogEntryType.Information)
            End If

            Socket.NotifyShutdownSync()
        End Sub
    End Class
End Namespace
