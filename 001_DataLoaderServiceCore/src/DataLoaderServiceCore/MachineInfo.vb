' Stores and reads this machine's service identity: a main token, optional secondary tokens, a
' machine GUID and a cached token-validity flag. Every member picks its store the same way. When
' PortableSettings.IsPortable() is true it uses the JSON settings or plain files; otherwise it
' uses values under one HKEY_LOCAL_MACHINE key. IsTokenValid asks the web service about the main
' token and writes the answer into the validity flag, which GetTokenValidFlag later reads without
' a network call.
Imports System.Runtime.CompilerServices
Imports [Global]

Namespace DataLoaderServiceCore
Public Class MachineInfo

  ''' <summary>
  ''' Same lookup as GetToken. In registry mode, a missing Token value yields the "" default.
  ''' </summary>
  Public Shared Function CurrentToken() As String
    If PortableSettings.IsPortable() Then
      Return PortableSettings.GetJsonSettings().Token
    Else
      Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")
    End If
  End Function

  Public Shared Sub SetToken(token)
    If PortableSettings.IsPortable() Then
      Dim lSettings = PortableSettings.GetJsonSettings()
      lSettings.Token = token
      PortableSettings.UpdateJsonSettings(lSettings)
    Else
      My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", token)
    End If
  End Sub

  Public Shared Function GetToken() As String
    If PortableSettings.IsPortable() Then
      Return PortableSettings.GetJsonSettings().Token
    Else
      Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")
    End If
  End Function

  ''' <summary>
  ''' True only when the stored main token is neither null nor empty. Because no return type is
  ''' declared, the result comes back as Object.
  ''' </summary>
  Public Shared Function HasToken()
    Dim lToken As String = String.Empty

    If PortableSettings.IsPortable() Then
      lToken = PortableSettings.GetJsonSettings().Token
    Else
      lToken = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "Token", "")
    End If

    Return Not String.IsNullOrEmpty(lToken)
  End Function

  ''' <summary>
  ''' A GUID is generated only when none is stored or the stored one is empty, so repeated calls
  ''' keep the same ID. GetMachineId returns an empty string until this has run.
  ''' </summary>
  Public Shared Sub SetMachineId()
    If PortableSettings.IsPortable() Then
      If Not IO.File.Exists(PortableSettings.MACHINE_ID_FILE_PATH) OrElse String.IsNullOrEmpty(IO.File.ReadAllText(PortableSettings.MACHINE_ID_FILE_PATH)) Then
        IO.File.WriteAllText(PortableSettings.MACHINE_ID_FILE_PATH, Guid.NewGuid().ToString())
      End If
    Else
      If String.IsNullOrEmpty(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", "")) Then
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", Guid.NewGuid().ToString())
      End If
    End If

  End Sub

  Public Shared Function GetMachineId() As String
    If PortableSettings.IsPortable() Then
      If IO.File.Exists(PortableSettings.MACHINE_ID_FILE_PATH) Then
        Return IO.File.ReadAllText(PortableSettings.MACHINE_ID_FILE_PATH)
      Else
        Return String.Empty
      End If
    Else
      Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "MachineGuid", "")
    End If
  End Function

  Public Shared Sub SetTokenValidFlag(pIsValid As Boolean)
    If PortableSettings.IsPortable() Then
      ' Portable mode keeps the flag as the text "1" or "0", and the registry keeps it as the
      ' integer 1 or 0. GetTokenValidFlag compares against the matching form.
      IO.File.WriteAllText(PortableSettings.VALIDITY_CHECK_FILE_PATH, If(pIsValid, "1", "0"))
    Else
      My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "TokenValid", If(pIsValid, 1, 0))
    End If
  End Sub

  Public Shared Function GetTokenValidFlag() As Boolean

    If PortableSettings.IsPortable() Then
      If IO.File.Exists(PortableSettings.VALIDITY_CHECK_FILE_PATH) Then
        Return IO.File.ReadAllText(PortableSettings.VALIDITY_CHECK_FILE_PATH) = "1"
      Else
        ' A missing flag file counts as invalid.
        Return False
      End If
    Else
      Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "TokenValid", 0) = 1
    End If
  End Function

  Public Shared Function GetSecondaryTokens() As List(Of String)
    If PortableSettings.IsPortable() Then
      Return PortableSettings.GetJsonSettings().SecondaryTokens
    Else
      Dim lTokenString As String = DirectCast(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", ""), String)

      ' A missing value becomes an empty string. Splitting on ";" and dropping empty pieces turns
      ' "a;;b;" into [a, b] and turns "" into an empty list.
      Dim lTokens As String() = If(lTokenString, String.Empty).Split(";")

      Return lTokens.Where(Function(t) As Boolean
                             Return Not String.IsNullOrEmpty(t)
                           End Function).ToList()

    End If
  End Function

  Public Shared Sub AddSecondaryToken(token As String)
    If PortableSettings.IsPortable() Then
      Dim lSettings = PortableSettings.GetJsonSettings()
      ' Duplicates are skipped, so each token is stored once and the settings are rewritten only
      ' when the list actually changes.
      If Not lSettings.SecondaryTokens.Contains(token) Then
        lSettings.SecondaryTokens.Add(token)
        PortableSettings.UpdateJsonSettings(lSettings)
      End If
    Else
      Dim lList As List(Of String) = GetSecondaryTokens()
      If Not lList.Contains(token) Then
        lList.Add(token)
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", String.Join(";", lList))
      End If
    End If
  End Sub

  Public Shared Sub RemoveSecondaryToken(token As String)
    If PortableSettings.IsPortable() Then
      Dim lSettings = PortableSettings.GetJsonSettings()
      If lSettings.SecondaryTokens.Contains(token) Then
        lSettings.SecondaryTokens.Remove(token)
        PortableSettings.UpdateJsonSettings(lSettings)
      End If
    Else
      Dim lList As List(Of String) = GetSecondaryTokens()
      If lList.Contains(token) Then
        ' List.Remove drops only the first match, which is enough while AddSecondaryToken keeps
        ' entries unique. The remaining list is re-joined with ";" and written back.
        lList.Remove(token)
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\TalvoLio\DataLoaderService", "SecondaryTokens", String.Join(";", lList))
      End If
    End If
  End Sub

  Public Shared Function IsTokenValid() As Boolean
    Try
      Dim lToken = GetToken()
      ' The token goes straight into the URL path, and the response body is read as a Boolean.
      Dim lRequest = New AdvancedHttpWebRequest(Configuration.WsUrl + "/DataLoader/Token/" + lToken + "/IsValid", "GET", "gzip, deflate")
      Configuration.ApplyProxySettings(lRequest.Base)

      Dim lIsValid = lRequest.GetResponseAs(Of Boolean)()
      ' Only a successful call updates the cached flag. On any exception the error is written to
      ' the Windows event log, the flag keeps its old value, and False is returned.
      SetTokenValidFlag(lIsValid)
      Return lIsValid
    Catch ex As Exception
      Core.LogWindowsEvent(Nothing, ex, EventLogEntryType.Error)
      Return False
    End Try
  End Function
End Class
End Namespace
