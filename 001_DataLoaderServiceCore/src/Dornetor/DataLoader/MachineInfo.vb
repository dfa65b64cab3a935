' Stores and reads this machine's identity and access tokens in one of two places, chosen on every
' call by PortableSettings.IsPortable: the JSON settings and side files in portable mode, or
' values under a fixed HKEY_LOCAL_MACHINE key otherwise. It covers the primary token, a list of
' secondary tokens, a generated machine GUID and a cached token-valid flag. IsTokenValid asks the
' web service about the primary token and stores the answer through SetTokenValidFlag, so
' GetTokenValidFlag returns the result of the last successful check. HasToken only checks the
' token's format locally and contacts no service.
Imports System.IO
Imports Dornetor.WebRequests

Namespace Dornetor.DataLoader
Public Class MachineInfo

    ''' <summary>
    ''' Uses the same lookup as GetToken; a missing registry value gives an empty string through the
    ''' default.
    ''' </summary>
    Public Shared Function CurrentToken() As String
        Dim result As String
        If PortableSettings.IsPortable Then
            result = PortableSettings.GetJsonSettings().Token
        Else
            result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")?.ToString()
        End If
        Return result
    End Function

    ''' <summary>
    ''' In portable mode the whole settings object is read, changed and written back, so the other
    ''' settings are kept.
    ''' </summary>
    Public Shared Sub SetToken(ByVal token As String)
        If PortableSettings.IsPortable Then
            Dim settings = PortableSettings.GetJsonSettings()
            settings.Token = token
            PortableSettings.UpdateJsonSettings(settings)
        Else
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", token)
        End If
    End Sub

    Public Shared Function GetToken() As String
        Dim result As String
        If PortableSettings.IsPortable Then
            result = PortableSettings.GetJsonSettings().Token
        Else
            result = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")?.ToString()
        End If
        Return result
    End Function

    ''' <summary>
    ''' A token must be non-blank and parse as a GUID. A blank token prints 'not set' and 'abc'
    ''' prints 'not valid'; both return False and write a line with a UTC timestamp to the console.
    ''' </summary>
    Public Shared Function HasToken() As Boolean
        Dim token As String = String.Empty
        If PortableSettings.IsPortable Then
            token = PortableSettings.GetJsonSettings().Token
        Else
            token = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")?.ToString()
        End If

        If String.IsNullOrWhiteSpace(token) Then
            Console.WriteLine("[" & DateTime.Now.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & " UTC] Token is not set")
            Return False
        End If

        Dim parsedGuid As Guid = New Guid
        If Not Guid.TryParse(token, parsedGuid) Then
            Console.WriteLine("[" & DateTime.Now.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & " UTC] Token is not valid")
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Creates a new GUID only when none is stored (the file is missing or empty, or the registry
    ''' value is empty), so an existing machine id survives repeated calls.
    ''' </summary>
    Public Shared Sub SetMachineId()
        If PortableSettings.IsPortable() Then
            If Not File.Exists(PortableSettings.MACHINE_ID_FILE_PATH) OrElse String.IsNullOrEmpty(File.ReadAllText(PortableSettings.MACHINE_ID_FILE_PATH)) Then
                File.WriteAllText(PortableSettings.MACHINE_ID_FILE_PATH, Guid.NewGuid.ToString)
            End If
        Else
            Dim machineId As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", "")?.ToString()
            If String.IsNullOrEmpty(machineId) Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", Guid.NewGuid.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' In portable mode this returns an empty string when the id file is absent; call SetMachineId
    ''' first to be sure a value exists.
    ''' </summary>
    Public Shared Function GetMachineId() As String
        If PortableSettings.IsPortable() Then
            If File.Exists(PortableSettings.MACHINE_ID_FILE_PATH) Then
                Return File.ReadAllText(PortableSettings.MACHINE_ID_FILE_PATH)
            Else
                Return String.Empty
            End If
        Else
            Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", "")?.ToString()
        End If
    End Function

    ''' <summary>
    ''' Registry mode stores 1 or 0 as an integer and prints nothing. Portable mode writes '1' or
    ''' '0' to a file and writes to the console only when the token is invalid.
    ''' </summary>
    Public Shared Sub SetTokenValidFlag(ByVal isValid As Boolean)
        If PortableSettings.IsPortable Then
            File.WriteAllText(PortableSettings.VALIDITY_CHECK_FILE_PATH, If(isValid, "1", "0"))
            If Not isValid Then
                Console.WriteLine("[" & DateTime.Now.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & " UTC] Token is not valid")
            End If
        Else
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "TokenValid", If(isValid, 1, 0))
        End If
    End Sub

    Public Shared Function GetTokenValidFlag() As Boolean
        If PortableSettings.IsPortable Then
            If File.Exists(PortableSettings.VALIDITY_CHECK_FILE_PATH) Then
                ' Only the exact text '1' counts as valid; a missing file also gives False.
                Return File.ReadAllText(PortableSettings.VALIDITY_CHECK_FILE_PATH) = "1"
            End If

            Return False
        Else
            ' The registry default of 0 covers a missing value, so this returns False until a 1
            ' has been written.
            Return (1).Equals(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "TokenValid", 0))
        End If
    End Function

    Public Shared Function GetSecondaryTokens() As List(Of String)
        Dim result As List(Of String)
        If PortableSettings.IsPortable Then
            result = PortableSettings.GetJsonSettings().SecondaryTokens
        Else
            ' Registry mode keeps the list as one string joined by semicolons. Empty pieces are
            ' dropped, so 'a;;b' gives [a, b] and a missing value gives an empty list.
            Dim secondaryTokens() As String = If(DirectCast(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", ""), String), "").Split(";"c)
            result = secondaryTokens.Where(Function(t) Not String.IsNullOrEmpty(t)).ToList()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds the token only when it is not already present, so the list has no duplicates; registry
    ''' mode rewrites the whole joined string.
    ''' </summary>
    Public Shared Sub AddSecondaryToken(ByVal token As String)
        If PortableSettings.IsPortable Then
            Dim settings = PortableSettings.GetJsonSettings()
            If Not settings.SecondaryTokens.Contains(token) Then
                settings.SecondaryTokens.Add(token)
                PortableSettings.UpdateJsonSettings(settings)
            End If
        Else
            Dim secondaryTokens As List(Of String) = GetSecondaryTokens()
            If Not secondaryTokens.Contains(token) Then
                secondaryTokens.Add(token)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", String.Join(";", secondaryTokens))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes one matching entry if present; a token that is not in the list leaves storage
    ''' untouched.
    ''' </summary>
    Public Shared Sub RemoveSecondaryToken(ByVal token As String)
        If PortableSettings.IsPortable Then
            Dim settings = PortableSettings.GetJsonSettings()
            If settings.SecondaryTokens.Contains(token) Then
                settings.SecondaryTokens.Remove(token)
                PortableSettings.UpdateJsonSettings(settings)
            End If
        Else
            Dim secondaryTokens As List(Of String) = GetSecondaryTokens()
            If secondaryTokens.Contains(token) Then
                secondaryTokens.Remove(token)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", String.Join(";", secondaryTokens))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the service whether the primary token is valid and caches the answer. On any failure,
    ''' such as a network error, the error goes to the Windows event log, the method returns False
    ''' and the cached flag keeps its old value.
    ''' </summary>
    Public Shared Function IsTokenValid() As Boolean
        Try
            Dim token As String = GetToken()
            Dim request = New AdvancedHttpWebRequest(Configuration.WsUrl + "/DataLoader/Token/" + token + "/IsValid", "GET", "gzip, deflate")
            Configuration.ApplyProxySettings(request.Base)
            Dim isValid = request.GetResponseAs(Of Boolean)()
            SetTokenValidFlag(isValid)
            Return isValid
        Catch ex As Exception
            Core.LogWindowsEvent(Nothing, ex, EventLogEntryType.Error)
            Return False
        End Try
    End Function
End Class
End Namespace
