' Locates the portable-mode files beside the running application and reads and writes its JSON
' settings. The presence of settings.json is what IsPortable treats as portable mode.
' GetJsonSettings and UpdateJsonSettings round-trip a whole PortableSettingsJSONObject through
' Newtonsoft.Json. Reading throws when the file is missing, so IsPortable is the check to make
' first.
Imports Newtonsoft.Json
Imports System.IO

Namespace Dornetor.DataLoader
Public Module PortableSettings

    ''' <summary>
    ''' BaseDirectory normally ends with a separator, so GetDirectoryName yields that directory
    ''' itself, e.g. C:\App\ gives C:\App.
    ''' </summary>
    Public JSON_SETTINGS_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "settings.json")
    Public PORTABLE_PID_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "portable.pid")
    Public UI_PID_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "ui.pid")
    Public MACHINE_ID_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "machine.id")
    Public VALIDITY_CHECK_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "validity.check")
    Public DATALOADER_LOG_FILE_PATH As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "dataloader.log")

    Public Function GetJsonSettings() As PortableSettingsJSONObject
        Return JsonConvert.DeserializeObject(Of PortableSettingsJSONObject)(File.ReadAllText(JSON_SETTINGS_FILE_PATH))
    End Function

    ''' <summary>
    ''' The whole file is overwritten, so any field left unset in settings is written with its
    ''' default value.
    ''' </summary>
    Public Sub UpdateJsonSettings(settings As PortableSettingsJSONObject)
        Dim jsonSettings As String = JsonConvert.SerializeObject(settings, Newtonsoft.Json.Formatting.Indented)
        File.WriteAllText(JSON_SETTINGS_FILE_PATH, jsonSettings)
    End Sub

    Public Function IsPortable() As Boolean
        Return File.Exists(JSON_SETTINGS_FILE_PATH)
    End Function

End Module

''' <summary>
''' Public fields are serialized under their own names. SecondaryTokens starts as an empty list, so
''' it is not Nothing when the JSON omits it.
''' </summary>
Public Class PortableSettingsJSONObject
    Public Token As String
    Public AutoUpdate As Boolean
    Public MasterWebServicesUrl As String
    Public ProxyUrl As String
    Public ProxyPort As Integer
    Public ProxyUserName As String
    Public ProxyPassword As String
    Public SecondaryTokens As New List(Of String)
End Class
End Namespace
