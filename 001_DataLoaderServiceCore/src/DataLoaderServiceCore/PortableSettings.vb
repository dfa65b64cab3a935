' Holds the paths of the files a portable install keeps next to the application, and reads and
' writes its settings.json as a PortableSettingsJSONObject. IsPortable reports whether that file
' exists, and callers check it before GetJsonSettings, which throws when the file is missing.
Imports System.IO
Imports Newtonsoft.Json

Namespace DataLoaderServiceCore
Public Module PortableSettings

  ''' <summary>
  ''' BaseDirectory usually ends in a separator, so GetDirectoryName just strips it: a base of
  ''' C:\app\ gives C:\app\settings.json.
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

  Public Sub UpdateJsonSettings(settings As PortableSettingsJSONObject)

    ' Overwrites the whole file with indented JSON, and fields not set on the object are written
    ' with their defaults.
    File.WriteAllText(JSON_SETTINGS_FILE_PATH, JsonConvert.SerializeObject(settings, Formatting.Indented))

  End Sub

  Public Function IsPortable() As Boolean

    Return File.Exists(JSON_SETTINGS_FILE_PATH)

  End Function

End Module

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
