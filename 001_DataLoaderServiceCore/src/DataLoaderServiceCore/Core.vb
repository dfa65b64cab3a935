Imports System.Net
Imports Microsoft.AspNet.SignalR.Client
Imports System.Threading
Imports [Global]

Namespace DataLoaderServiceCore
    Public Class Core

#Region "Constants"

        ''' <summary>
        ''' Delay in ms before each one-shot run of the secondary-token timer.
        ''' </summary>
        Private Const _SecondaryTokensChangeCheckTimerInterval = 1000 'ms
#End Region

#Region "Public Fields"

        ''' <summary>
        ''' Signalled by the timer handlers to end the main loop's blocking wait.
        ''' </summary>
        Public Shared _MainLoopWait As AutoResetEvent

        Public Shared _MustUpdate As Boolean = False
        Public Shared _Updating As Boolean = False
        ''' <summary>
        ''' CheckAutoUpdate updates only while this is 0 or less. It is reset to 0 after each
        ''' disconnect.
        ''' </summary>
        Public Shared _ProcessesRunning As Integer = 0
#End Region

#Region "Private Fields"

        Private Shared _LastTokenSeenInRegistry As String
        Private Shared _LastSecondaryTokensSeenInRegistry As String

        Private Shared _SecondaryTokensChangeCheckTimer As Timer
        Private Shared _IsSecondaryTokensChangeCheckTimerEnabled As Boolean = False
#End Region

        Public Shared Sub RunService()

            Try

                ' Set before the first HTTPS request, i.e. the version check and the socket
                ' connection.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Dim vVersion As String = "unknown"

                vVersion = Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString
                LogWindowsEvent("DataLoader is starting (version " & vVersion & ").",
                                Nothing,
                                EventLogEntryType.Information)

                'Initialize the machine Id window registry key (create if missing)
                MachineInfo.SetMachineId()

                'initialize the machine token valid flag if missing
                MachineInfo.SetTokenValidFlag(True)

                'Perform cleanup of leftover temporary files after install
                PerformInstallCleanup()

                'always point to global ws url if it is empty in reg
                If (String.IsNullOrEmpty(Configuration.WsUrl)) Then
                    Configuration.WsUrl = "https://ws.dataservice.example/"
                End If
                'initialize region ws url to same as global ws url if not exists (for backward compatibility)
                If (String.IsNullOrEmpty(Configuration.RegionWsUrl)) Then
                    ' The regional URL is used for the connection check; the global URL is used
                    ' for the version check.
                    Configuration.RegionWsUrl = Configuration.WsUrl
                End If

                'first check for autoupdate
                CheckAutoUpdate()

                'Create the event in non-signaled state
                _MainLoopWait = New AutoResetEvent(False)

                'start timer to check token validity every 1 hour
                Dim vCheckTokenValidityTimer As New Timers.Timer(3600000) ' 1 hour
                AddHandler vCheckTokenValidityTimer.Elapsed, Sub() CheckTokenValidity()

                'start timer to check for token change every second
                Dim vCheckTokenChangeTimer As New Timers.Timer(1000)
                AddHandler vCheckTokenChangeTimer.Elapsed, Sub() CheckTokenChange()

                'start timer to check for secondary token change
                _LastSecondaryTokensSeenInRegistry = String.Join(";", MachineInfo.GetSecondaryTokens())
                ' This first run fires after 1000 ms. The baseline is read just before it, so
                ' tokens already present at startup are never registered by the watcher.
                _SecondaryTokensChangeCheckTimer = _
                    New Timer(Sub() CheckSecondaryTokensChange(),
                              Nothing,
                              _SecondaryTokensChangeCheckTimerInterval,
                              Timeout.Infinite)


                'start timer to check for auto-update
                Dim vAutoUpdateTimer As New Timers.Timer(3600000) ' 1 hour
                AddHandler vAutoUpdateTimer.Elapsed, Sub() CheckAutoUpdate()
                vAutoUpdateTimer.Start() ' started immediately

                'start timer to check ws every 3 minutes
                Dim vKeepConnectionAliveTimer As New Timers.Timer(180000) ' 3 minutes
                AddHandler vKeepConnectionAliveTimer.Elapsed, Sub() KeepConnectionAlive()

                ' If OpenSocketConnection returns False, the loop starts a new pass straight away,
                ' rechecking auto-update and the token first.
                Do

                    'check if autoupdate was enabled while waiting for a valid token / connection
                    CheckAutoUpdate()
                    Dim vInvalidTokenReported As Boolean = False
                    'don't start the connection to the WS until a valid token exists
                    Do While (Not MachineInfo.HasToken()) OrElse
                        (Not MachineInfo.GetTokenValidFlag()) OrElse
                        (Not MachineInfo.IsTokenValid())

                        ' Print only once per wait. The flag is reset on each outer pass.
                        If (PortableSettings.IsPortable() And Not vInvalidTokenReported) Then
                            Console.WriteLine($"[{DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")} UTC] Token is not valid")
                            vInvalidTokenReported = True
                        End If
                        Thread.Sleep(3000)
                    Loop

                    'check for region setting update there also
                    Configuration.UpdateRegionSettings()

                    LogWindowsEvent("Global WS Url: " & Configuration.WsUrl & " ; Regional WS Url: " & Configuration.RegionWsUrl,
                                Nothing,
                                 EventLogEntryType.Information)

                    ' The token timers and the keep-alive timer run only while a connection is
                    ' open. The auto-update timer runs in every state.
                    If (Socket.OpenSocketConnection()) Then
                        vCheckTokenValidityTimer.Start()
                        vKeepConnectionAliveTimer.Start()
                        vCheckTokenChangeTimer.Start()
                        ' The secondary timer keeps firing while disconnected. This flag only
                        ' decides whether its callback does any work.
                        _IsSecondaryTokensChangeCheckTimerEnabled = True 'watching of secondary tokens can only occur after socket opened (i.e. when a primary token is active above)
                        ' Clear any Set left over from a handler that fired around the previous
                        ' disconnect, so WaitOne waits for a new one.
                        _MainLoopWait.Reset() 'resets to non-signaled state, meaning calls to WaitOne() will block.
                        ' Blocks until CheckTokenValidity, CheckTokenChange or KeepConnectionAlive
                        ' calls Set. The loop then stops the timers and goes back to waiting for a
                        ' valid token.
                        _MainLoopWait.WaitOne() 'blocking

                        'stop timers if we stop waiting
                        vCheckTokenValidityTimer.Stop()
                        vKeepConnectionAliveTimer.Stop()
                        vCheckTokenChangeTimer.Stop()
                        _IsSecondaryTokensChangeCheckTimerEnabled = False

                        'if we are past the blocking, it means we got disconnected, reset processes running value
                        Interlocked.Exchange(_ProcessesRunning, 0)

                    End If

                Loop While (True)

            Catch ex As Exception

                ' The error is logged and then rethrown, so the caller of RunService sees the
                ' failure.
                LogWindowsEvent("An error occurred in DataLoaderService.",
                   ex,
                   EventLogEntryType.[Error])

                Throw

            End Try

        End Sub


        Private Shared Sub CheckTokenValidity()

            ' AndAlso skips IsTokenValid when there is no token.
            If (Not (MachineInfo.HasToken() AndAlso MachineInfo.IsTokenValid())) Then
                LogWindowsEvent("Security token was found not valid - closing connection.",
                                Nothing,
                                 EventLogEntryType.Information)
                ' Stop the connection first, then wake the main loop so it waits again for a valid
                ' token.
                Socket._Connection.Stop()
                _MainLoopWait.Set()
            End If

        End Sub

        'checks if machine token was changed in registry and reconnects socket if so
        Private Shared Sub CheckTokenChange()

            ' The first tick only records a baseline. While the token read is empty, the baseline
            ' stays empty, so the first non-empty token is recorded here and is not treated as a
            ' change.
            If (String.IsNullOrEmpty(_LastTokenSeenInRegistry)) Then
                _LastTokenSeenInRegistry = MachineInfo.CurrentToken()
            Else
                If Not String.Equals(MachineInfo.CurrentToken(), _LastTokenSeenInRegistry) Then
                    _LastTokenSeenInRegistry = MachineInfo.CurrentToken()
                    'disconnect from ws immediately and reconnect with new token
                    NotifyShutdown()
                    ' The main loop stops the timers and waits for a valid token before
                    ' reconnecting with the new one.
                    Socket._Connection.Stop()
                    _MainLoopWait.Set()
                End If
            End If

        End Sub

        'checks if secondary tokens were changed in registry and registers or unregisters them
        Private Shared Sub CheckSecondaryTokensChange()

            If _IsSecondaryTokensChangeCheckTimerEnabled Then

                Try

                    If Not String.Equals(String.Join(";", MachineInfo.GetSecondaryTokens()), _LastSecondaryTokensSeenInRegistry) Then

                        ' Splitting an empty baseline gives one empty entry. The Where filters
                        ' below drop empty entries, so they are never registered or unregistered.
                        Dim vPreviousSecondaryTokens = _LastSecondaryTokensSeenInRegistry.Split(";").ToList()
                        Dim vCurrentSecondaryTokens = MachineInfo.GetSecondaryTokens()

                        'if secondary tokens were added to the registry
                        For Each vSecondaryToken In vCurrentSecondaryTokens.Except(vPreviousSecondaryTokens).Where(Function(X) Not String.IsNullOrEmpty(X))
                            'register secondary token (if supporting this process type.  This is the most common behavior so far)
                            Socket.RegisterConnectionWithDataLoader(vSecondaryToken, True)
                            _LastSecondaryTokensSeenInRegistry &= ";" & vSecondaryToken
                            ' Trim drops the leading separator when the baseline was empty, e.g.
                            ' "" & ";" & "abc" = ";abc" becomes "abc".
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Trim(";")
                        Next

                        'if secondary tokens were removed from the registry
                        For Each vSecondaryToken In vPreviousSecondaryTokens.Except(vCurrentSecondaryTokens).Where(Function(X) Not String.IsNullOrEmpty(X))
                            'unregister secondary token (if supporting this process type.  This is the most common behavior so far)
                            Socket.UnregisterConnectionWithDataLoader(vSecondaryToken)
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Replace(vSecondaryToken, "")
                            ' Collapse the gap left by Replace, e.g. removing "b" from "a;b;c"
                            ' gives "a;;c", which becomes "a;c". Removing "a" gives ";b;c", which
                            ' becomes "b;c".
                            _LastSecondaryTokensSeenInRegistry = _LastSecondaryTokensSeenInRegistry.Replace(";;", ";").Trim(";")
                        Next

                    End If

                Catch ex As Exception
                    LogWindowsEvent("An error occurred watching the secondary tokens.",
                                    Nothing,
                                    EventLogEntryType.Error)
                End Try

            End If

            ' The timer is one-shot (period Timeout.Infinite) and is re-armed here after each run,
            ' so checks never overlap. It is re-armed even when the flag is off or the check
            ' threw, so the watch never stops for good.
            _SecondaryTokensChangeCheckTimer = _
                New Timer(Sub() CheckSecondaryTokensChange(),
                          Nothing,
                          _SecondaryTokensChangeCheckTimerInterval,
                          Timeout.Infinite)

        End Sub

        'Send connected notification to WS at regular interval
        Private Shared Sub KeepConnectionAlive()

            If Socket._Connection.State <> Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                LogWindowsEvent("Found disconnected from TalvoLio endpoint.",
                               Nothing,
                               EventLogEntryType.Information)
                Socket._Connection.Stop()
                ' Every failure path below also stops the connection and signals the main loop.
                ' After a failed check, Return skips the staleness test.
                _MainLoopWait.Set() 'reconnect or exit loop (in start)

            Else
                Try

                    'when connected, validate the connection id with the ws is the right one
                    Dim vConnectionCheckRequest As New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "dataloader/" & MachineInfo.CurrentToken() & "/connection/" & Socket._Connection.ConnectionId & "/check", "GET", "gzip, deflate")
                    Configuration.ApplyProxySettings(vConnectionCheckRequest.Base)
                    Dim vConnectionCheckResult = vConnectionCheckRequest.GetResponseAsText()

                    ' The body is a JSON string, so the expected text includes the quotes: "OK".
                    If vConnectionCheckResult <> """OK""" Then
                        LogWindowsEvent("Found connection ID that does not match (" & vConnectionCheckResult & ").",
                               Nothing,
                               EventLogEntryType.Information)
                        Socket._Connection.Stop()
                        _MainLoopWait.Set()
                        Return
                    End If

                Catch vError As Exception
                    LogWindowsEvent("Error checking connection ID.",
                               vError,
                               EventLogEntryType.Information)
                    Socket._Connection.Stop()
                    _MainLoopWait.Set()
                    Return
                End Try

                'Check if we received check response recently
                If (DateTimeOffset.Now.Subtract(Socket._LastConnectionCheckReceived) > TimeSpan.FromMinutes(10)) Then
                    LogWindowsEvent("Did not receive a check recently.",
                               Nothing,
                               EventLogEntryType.Information)
                    Socket._Connection.Stop()
                    _MainLoopWait.Set() 'reconnect or exit loop (in start)
                End If
            End If

        End Sub

        Private Shared Sub CheckAutoUpdate()

            If Configuration.AutoUpdate Then
                Try

                    Dim vVersionRequest As New AdvancedHttpWebRequest(Configuration.WsUrl & "dataloader/version", "GET", "gzip, deflate")
                    Configuration.ApplyProxySettings(vVersionRequest.Base)

                    'remove surrounding quotes
                    Dim vCurrentVersionString As String = vVersionRequest.GetResponseAsText.Trim(ControlChars.Quote)

                    Dim vCurrentVersion As New Version(vCurrentVersionString)

                    'Get version executable (to handle potential manual copy of older version)
                    Dim vClientVersion As New Version(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.ToString)

                    ' Version compares each part as a number, so 1.10.0 is greater than 1.9.0.
                    If (vCurrentVersion > vClientVersion) Then


                        _MustUpdate = True

                        LogWindowsEvent(String.Concat("Found a newer version on server (", Configuration.WsUrl, ") (client: ",
                                                      vClientVersion.ToString, "; server: ", vCurrentVersion.ToString, ")."),
                                        Nothing,
                                        EventLogEntryType.Information)

                        'if no other thread is running, update the service
                        If (Interlocked.Read(_ProcessesRunning) <= 0) Then
                            ' Update blocks the calling thread until the updater process exits.
                            Update()
                        End If
                    End If
                Catch vError As Exception
                    LogWindowsEvent("An error occurred checking for a newer version.",
                                    vError,
                                    EventLogEntryType.Error)
                End Try

            End If

        End Sub

        Public Shared Sub LogWindowsEvent(pMessage As String,
                                   Optional pException As Exception = Nothing,
                                   Optional pSeverity As EventLogEntryType = EventLogEntryType.Information)

            Try

                ' Portable mode writes to the console and to a log file. Non-portable mode writes
                ' to the Windows event log.
                If PortableSettings.IsPortable Then

                    'Convert Message level to String
                    Dim vSeverity As String = ""
                    ' Any other severity leaves vSeverity empty, and the file line then shows
                    ' "[]".
                    Select Case pSeverity
                        Case EventLogEntryType.Error
                            vSeverity = "error"
                        Case EventLogEntryType.Information
                            vSeverity = "information"
                        Case EventLogEntryType.Warning
                            vSeverity = "warning"
                    End Select

                    Dim vContent As String = pMessage

                    If (pException IsNot Nothing) Then
                        vContent = vContent & " - " & GetFullExceptionErrorMessageString(pException)
                    End If

                    Console.WriteLine($"[{DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")} UTC] {vContent}")
                    IO.File.AppendAllText(PortableSettings.DATALOADER_LOG_FILE_PATH, $"[{DateTime.Now.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss")} UTC][{vSeverity}] {vContent}{vbCrLf}")
                End If
            Catch ex As Exception
            End Try

            If Not PortableSettings.IsPortable Then


                Try

                    Dim vSource As String = "TalvoLio DataLoader Service"

                    ' 32-bit and 64-bit processes log under different event sources.
                    If Environment.Is64BitProcess Then
                        vSource &= " (64-bit)"
                    End If

                    ' Creating a source needs rights the process may lack. The failure is
                    ' swallowed by the catch below.
                    If (Not EventLog.SourceExists(vSource)) Then
                        EventLog.CreateEventSource(vSource, "Application")
                    End If

                    Dim vContent As String = pMessage

                    If (pException IsNot Nothing) Then
                        vContent = vContent & ControlChars.NewLine & ControlChars.NewLine &
                               GetFullExceptionErrorMessageString(pException)
                    End If

                    EventLog.WriteEntry(vSource, vContent, pSeverity)

                Catch ex As Exception
                    'do nothing
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Walks the InnerException chain. For each level it writes ToString, then any Data pairs
        ''' as "- 'key': 'value'", then a blank line.
        ''' </summary>
        Private Shared Function GetFullExceptionErrorMessageString(pException As Exception) As String

            Dim vFullMessageTexts = String.Empty
            Dim vExceptionToReport As Exception = pException

            Do While (vExceptionToReport IsNot Nothing)
                vFullMessageTexts &= vExceptionToReport.ToString() & ControlChars.CrLf

                'Check if exception has additional data objects attached to the base exception
                If (vExceptionToReport.Data IsNot Nothing) Then

                    Dim vEnumerator = vExceptionToReport.Data.GetEnumerator()

                    'Enumerate and render Data
                    Do While (vEnumerator.MoveNext)

                        Dim vCurrentItem = vEnumerator.Current

                        vFullMessageTexts &= $"- '{vCurrentItem.Key}': '{vCurrentItem.Value}'" & ControlChars.CrLf

                    Loop

                End If

                vFullMessageTexts &= ControlChars.CrLf
                vExceptionToReport = vExceptionToReport.InnerException

            Loop

            Return vFullMessageTexts

        End Function


        Private Shared Sub PerformInstallCleanup()
            'The cleanup runs as a background task on startup, waiting for the updater to terminate before removing the temporary folder
            Dim vCleanupTask As New System.ComponentModel.BackgroundWorker
            AddHandler vCleanupTask.DoWork, Sub()
                                                ' Wait 10 s before deleting _tmp at startup. A
                                                ' failed delete is only logged as a warning, so
                                                ' startup continues.
                                                Threading.Thread.Sleep(10000)
                                                Try
                                                    If IO.Directory.Exists((AppDomain.CurrentDomain.BaseDirectory & "_tmp")) Then
                                                        IO.Directory.Delete((AppDomain.CurrentDomain.BaseDirectory & "_tmp"), True)
                                                    End If
                                                Catch ex As Exception
                                                    LogWindowsEvent("TMP folder was not deleted.", ex, EventLogEntryType.Warning)
                                                End Try
                                            End Sub
            vCleanupTask.RunWorkerAsync()
        End Sub

        Public Shared Sub Update()

            ' CheckAutoUpdate is called from the hourly timer and from the main loop, so a second
            ' call returns while an update is in progress.
            If _Updating Then Exit Sub

            _Updating = True

            Try

                'copy app to a tmp app
                Dim vTmpFolder As String = AppDomain.CurrentDomain.BaseDirectory & "_tmp"
                'delete if exists old tmp dir
                If (IO.Directory.Exists(vTmpFolder)) Then
                    IO.Directory.Delete(vTmpFolder, True)
                End If
                'create new tmp dir
                IO.Directory.CreateDirectory(vTmpFolder)
                'copy files
                For Each vFile In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
                    ' Only top-level files are copied; subfolders are not. The _tmp folder must
                    ' not exist yet, because File.Copy here does not overwrite.
                    IO.File.Copy(vFile, AppDomain.CurrentDomain.BaseDirectory & "_tmp" & IO.Path.DirectorySeparatorChar & IO.Path.GetFileName(vFile))
                Next

                'run the updater from the tmp folder
                Dim vProcess As New Process With {
                    .StartInfo = New ProcessStartInfo With {
                        .FileName = "DataLoaderServiceUpdater.exe",
                        .WorkingDirectory = vTmpFolder
                        }
                               }
                AddHandler vProcess.Exited, Sub() _Updating = False
                vProcess.Start()
                vProcess.WaitForExit()

            Catch vError As Exception

                LogWindowsEvent("Error during update.",
                                vError,
                                EventLogEntryType.Error)

            Finally

                ' Runs on success and on error, so a failed update never blocks later attempts.
                _Updating = False

            End Try

        End Sub

        Public Shared Function EscapeJsonQuotes(pString As String) As String
            ' Only double quotes are escaped, e.g. a"b becomes a\"b.
            Return pString.Replace("""", "\""")
        End Function

        Public Shared Sub NotifyShutdown()

            Socket.NotifyShutdown()

        End Sub

        Public Shared Sub NotifyShutdownSync()

            Socket.NotifyShutdownSync()

        End Sub


    End Class
End Namespace
