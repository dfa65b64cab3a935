' Opens an SSH connection from a SSHTunnelOptions bundle, forwards a local port through it to a
' remote host and port, and runs a caller-supplied function against the local end of that tunnel.
' The authentication method chooses between a password and a private-key connection description.
' The client is then connected and the forwarded port registered and started, and the function is
' invoked only after both succeed. Its return value becomes the method's result, and the port and
' then the client are stopped and released whether the function returns or throws.
Imports System.IO
Imports Renci.SshNet

#Disable Warning IDE1006 ' Naming Styles
Module SSHTunnelHelper
#Enable Warning IDE1006 ' Naming Styles
    Class SSHTunnelOptions
        Public SSHServerHost As String
        Public SSHPort As Integer
        Public AuthenticationMethod As SSHAuthenticationMethod
        Public User As String
        Public Password As String
        ''' <summary>
        ''' Holds the key text itself, not a file path; it is encoded as UTF-8 and read from memory.
        ''' </summary>
        Public PrivateKey As String
        Public PrivateKeyPassPhrase As String
        Public RemoteHost As String
        Public LocalHost As String
        Public RemotePort As Integer
        Public LocalPort As Integer
    End Class

    Enum SSHAuthenticationMethod
        Password
        PrivateKey
    End Enum

    Function ExecuteActionViaSSHTunnel(ByVal action As Func(Of String, Integer, Object), ByVal options As SSHTunnelOptions) As Object
        Dim SSHServerHost As String = options.SSHServerHost
        Dim SSHPort As Integer = options.SSHPort
        Dim AuthenticationMethod As SSHAuthenticationMethod = options.AuthenticationMethod
        Dim User As String = options.User
        Dim Password As String = options.Password
        Dim PrivateKey As String = options.PrivateKey
        Dim PrivateKeyPassPhrase As String = options.PrivateKeyPassPhrase
        Dim RemoteHost As String = options.RemoteHost
        Dim RemotePort As Integer = options.RemotePort
        Dim LocalHost As String = options.LocalHost
        Dim LocalPort As Integer = options.LocalPort

        Dim conInfo As ConnectionInfo = Nothing

        Select Case AuthenticationMethod
            Case SSHAuthenticationMethod.Password

                conInfo = New PasswordConnectionInfo(SSHServerHost,
                                                     SSHPort,
                                                     User,
                                                     Password)

            Case SSHAuthenticationMethod.PrivateKey

                Dim keyStream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(PrivateKey))
                ' An empty or missing passphrase is passed as Nothing, so an unencrypted key loads
                ' without one.
                Dim pkf As PrivateKeyFile = New PrivateKeyFile(keyStream, If(String.IsNullOrEmpty(PrivateKeyPassPhrase), Nothing, PrivateKeyPassPhrase))
                conInfo = New PrivateKeyConnectionInfo(SSHServerHost,
                                                       SSHPort,
                                                       User,
                                                       New PrivateKeyFile() {pkf})

        End Select

        Using client = New SshClient(conInfo)
            Try
                client.Connect()

                If client.IsConnected Then
                    ' CUInt turns a negative port number into an OverflowException before anything
                    ' is forwarded.
                    Using port = New ForwardedPortLocal(LocalHost, CUInt(LocalPort), RemoteHost, CUInt(RemotePort))
                        Try
                            client.AddForwardedPort(port)
                            port.Start()


                            If port.IsStarted Then
                                ' The function receives BoundPort, the port actually listening,
                                ' rather than the requested LocalPort; assigning to the function
                                ' name sets the method's return value.
                                ExecuteActionViaSSHTunnel = action.Invoke(LocalHost, CInt(port.BoundPort))
                            Else
                                Throw New TalvoLioException(String.Format("Cannot forward port {0}:{1} to {2}:{3}",
                                                                         LocalHost,
                                                                         LocalPort,
                                                                         RemoteHost,
                                                                         RemotePort), Nothing)
                            End If
                        Finally
                            ' Runs even when the function throws, so the local listener is closed
                            ' before the SSH session is dropped.
                            port.Stop()
                            port.Dispose()
                        End Try
                    End Using
                Else
                    Throw New TalvoLioException("Cannot connect to SSH Server", Nothing)
                End If
            Finally
                client.Disconnect()
                client.Dispose()
            End Try
        End Using
    End Function

End Module
