Imports System.Net
Imports Microsoft.AspNet.SignalR.Client
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Namespace DataLoaderServiceCore
''' <summary>
''' Shared settings accessors. Every property checks PortableSettings.IsPortable() on each call and
''' then uses either the portable JSON settings or the registry key under HKEY_LOCAL_MACHINE, so
''' changing the mode changes which store is read and written.
''' </summary>
Public Class Configuration

    'Registry entry for the Webservices Url
    Public Shared Property WsUrl As String
        Get
            Dim result = String.Empty
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.MasterWebServicesUrl

            Else
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "WsUrl",
                                                       "")
            End If

            ' A trailing slash lets callers append relative paths such as "dataloader/token/..."
            ' directly. An empty or missing value stays empty.
            If Not String.IsNullOrEmpty(result) AndAlso Not result.EndsWith("/") Then
                result += "/"
            End If

            Return result
        End Get
        Set(value As String)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings
                Json.MasterWebServicesUrl = value
                ' The whole settings object is loaded, one field is changed, and the object is
                ' written back, so the other portable settings are kept.
                PortableSettings.UpdateJsonSettings(Json)
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "WsUrl", value)
            End If

        End Set
    End Property

    'This parameter is set automatically at the beginning of each session with the master server depending on the region
    Private Shared _RegionWsUrl As String
    Public Shared Property RegionWsUrl As String
        Get
            Dim result = _RegionWsUrl
            If Not String.IsNullOrEmpty(result) AndAlso Not result.EndsWith("/") Then
                result += "/"
            End If
            Return result
        End Get
        Set(value As String)
            ' This value is held only in memory and is never persisted, so it must be set again by
            ' UpdateRegionSettings in each process.
            _RegionWsUrl = value
        End Set
    End Property

    'Registry entry for the Proxy Url
    Public Shared Property ProxyUrl As String
        Get
            Dim result As String
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.ProxyUrl
            Else
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                                       "ProxyUrl", "")
            End If
            Return result

        End Get
        Set(value As String)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings
                Json.ProxyUrl = value
                PortableSettings.UpdateJsonSettings(Json)
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "ProxyUrl",
                                              value)
            End If

        End Set
    End Property

    'Registry entry for the proxy port
    Public Shared Property ProxyPort As String
        Get
            Dim result As String
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.ProxyPort
            Else
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                                       "ProxyPort", "")
            End If
            Return result
        End Get
        Set(value As String)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings

                Json.ProxyPort = value
                PortableSettings.UpdateJsonSettings(Json)
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "ProxyPort",
                                              value)
            End If

        End Set
    End Property

    'Registry entry for the proxy username
    Public Shared Property ProxyUsername As String
        Get
            Dim result As String
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.ProxyUserName
            Else
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                                       "ProxyUsername", "")
            End If
            Return result
        End Get
        Set(value As String)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings

                Json.ProxyUserName = value
                PortableSettings.UpdateJsonSettings(Json)
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                              "ProxyUsername", value)
            End If

        End Set
    End Property

    'Registry entry for the proxy password
    Public Shared Property ProxyPassword As String
        Get
            Dim result As String
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.ProxyPassword
            Else
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                                       "ProxyPassword", "")
                ' Only the registry copy is encrypted; the portable file holds the password as
                ' given. A blank value skips decryption, and a value that cannot be decrypted
                ' comes back as "" because Decrypt swallows its errors.
                If Not String.IsNullOrWhiteSpace(result) Then
                    result = Decrypt(result)
                End If
            End If
            Return result
        End Get
        Set(value As String)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings
                Json.ProxyPassword = value
                PortableSettings.UpdateJsonSettings(Json)
            Else
                ' Blank passwords are stored as they are, which matches the getter's whitespace
                ' check that skips Decrypt.
                If Not String.IsNullOrWhiteSpace(value) Then value = Encrypt(value)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                              "ProxyPassword", value)
            End If

        End Set
    End Property

    'Registry entry for the AutoUpdate
    Public Shared Property AutoUpdate As Boolean
        Get
            Dim result As Boolean
            If PortableSettings.IsPortable() Then
                result = PortableSettings.GetJsonSettings.AutoUpdate
            Else
                ' The default is True when the value is absent. The registry returns an Object,
                ' which is converted to Boolean on assignment.
                result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                                       "AutoUpdate", True)
            End If

            Return result
        End Get
        Set(value As Boolean)
            If PortableSettings.IsPortable() Then
                Dim Json As PortableSettingsJSONObject = PortableSettings.GetJsonSettings
                Json.AutoUpdate = value
                PortableSettings.UpdateJsonSettings(Json)
            Else
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService",
                                              "AutoUpdate", value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Makes up to 5 attempts, waiting 5, 10, 15 and 20 seconds between them (50 seconds in all).
    ''' After the last failure it falls back to WsUrl, so RegionWsUrl is set on every path out of
    ''' this method.
    ''' </summary>
    Public Shared Sub UpdateRegionSettings()
        Dim retry = True
        Dim count = 1
        Dim retryCount = 5
        Do
            Try
                'Call the Web Service deamon
                Dim apiAdvancedWebRequest =
                        New AdvancedHttpWebRequest(WsUrl & "dataloader/token/" & MachineInfo.CurrentToken() &
                                                   "/regionwsurl", "GET", "gzip, deflate")

                ' The proxy must be applied before the response is requested, because that call
                ' sends the request.
                Configuration.ApplyProxySettings(apiAdvancedWebRequest.Base)

                ' The response is a JSON string literal. Trimming the quotes and unescaping "\/"
                ' gives a plain url, e.g. "a\/b" becomes a/b.
                RegionWsUrl = apiAdvancedWebRequest.GetResponseAsText.Trim(Chr(34)).Replace("\/", "/")

                ' This is reached only when nothing above threw.
                retry = False
            Catch ex As Exception
                If count = retryCount Then
                    RegionWsUrl = WsUrl
                    LogWindowsEvent(
                        "Unable to get the regional webservices url. Will fallback to the master url.", ex, EventLogEntryType.Error)
                    retry = False
                Else
                    Threading.Thread.Sleep(count*5000) 'Gradually increase the delay before each retry
                    count += 1
                End If
            End Try
        Loop While retry
    End Sub

    ''' <summary>
    ''' When no proxy is configured, the request keeps whatever proxy it already had.
    ''' </summary>
    Public Shared Sub ApplyProxySettings(pRequest As WebRequest)
        Dim proxy = GetProxy()
        If proxy IsNot Nothing Then pRequest.Proxy = proxy
    End Sub

    Public Shared Sub ApplyProxySettings(pConnection As HubConnection)
        Dim proxy = GetProxy()
        If proxy IsNot Nothing Then pConnection.Proxy = proxy
    End Sub

    Private Shared Function GetProxy() As IWebProxy
        ' A proxy is built only when both url and port are set. The port must parse as an integer
        ' or CInt throws.
        If Not String.IsNullOrWhiteSpace(ProxyUrl) AndAlso Not String.IsNullOrWhiteSpace(ProxyPort) Then
            Dim proxy = New WebProxy(ProxyUrl, CInt(ProxyPort))
            ' Credentials are attached only when a username is set; the password may be empty.
            If Not String.IsNullOrWhiteSpace(ProxyUsername) Then proxy.Credentials = New NetworkCredential(ProxyUsername, ProxyPassword)
            Return proxy
        End If
        Return Nothing
    End Function

    'Enter your encryption Key, this can be anything you want
    Private Const EncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    'Private shared bytes for the encryption key and the initialization vector
    Private Shared key As Byte() = {}
    Private Shared IV As Byte() = {&H55, &H34, &H56, &H25, &H90, &HAB, &H13, &H37}

    ''' <summary>
    ''' The key is the first 8 characters of EncryptionKey in UTF-8, and DES needs exactly 8 key
    ''' bytes. Any failure, such as bad base64 or bad padding, returns "".
    ''' </summary>
    Public Shared Function Decrypt(ByVal stringToDecrypt As String) As String
        Try
            Dim inputByteArray(stringToDecrypt.Length) As Byte

            'convert the encryption key into bytes for the decryption algorithm
            key = System.Text.Encoding.UTF8.GetBytes(Left(EncryptionKey, 8))

            'create a new DES cryptography object
            Dim des As New DESCryptoServiceProvider

            'change the encrypted string to a byte array 
            inputByteArray = Convert.FromBase64String(stringToDecrypt)

            'create a memory stream to hold the decrypted data
            Dim ms As New System.IO.MemoryStream
            'create a cryptostream object to decrypt the message

            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), System.Security.Cryptography.CryptoStreamMode.Write)
            'Write the byte array out to the crypto stream - that will decrypt it
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock processes the last padded block; without it the final bytes of
            ' plaintext would be missing.
            cs.FlushFinalBlock()
            'the decrypted data should be in the memory stream
            '- decode it back to the original encoding for display
            Decrypt = System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            Decrypt = ""
        End Try
    End Function

    ''' <summary>
    ''' Output is the base64 text of the DES ciphertext, padded to a multiple of 8 bytes, e.g. 5
    ''' ASCII characters give 8 bytes and 12 base64 characters. On failure this returns "", and the
    ''' setter would store that.
    ''' </summary>
    Public Shared Function Encrypt(ByVal stringToEncrypt As String) As String
        Try
            'convert the encryption key into bytes for the encryption algorithm
            key = System.Text.Encoding.UTF8.GetBytes(Left(EncryptionKey, 8))

            'create a new DES cryptography object
            Dim des As New DESCryptoServiceProvider
            'change the stringtoencrypt to a byte array
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(stringToEncrypt)

            'create a memory stream to hold the encrypted data
            Dim ms As New System.IO.MemoryStream
            'create a cryptostream object to encrypt the message
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            'Write the byte array out to the crypto stream - that will encrypt it
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()

            'the encrypted data should be in the memory stream

            '- encode it as base64 text for storage
            Encrypt = Convert.ToBase64String(ms.ToArray)
        Catch ex As Exception
            Encrypt = ""
        End Try
    End Function

End Class
End Namespace
