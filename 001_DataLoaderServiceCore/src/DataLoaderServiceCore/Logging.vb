' Keeps two kinds of log. Client records each data load in an XML file beside the running
' assembly. AddLogEntry appends a "started" entry under a key the caller chooses, and
' UpdateLogEntry later finds that key to set the final status and output, so the add must come
' first and use the same key. Server posts one message, with the whole exception chain flattened
' to text, as JSON to the region web service. Both catch and discard every exception, so a logging
' failure never reaches the caller.
Imports System.Web
Imports [Global]

Namespace DataLoaderServiceCore
Public Module Logging

	Public Class Client
    ''' <summary>
    ''' Every Client call reads and writes this one file, which sits in the folder of the executing
    ''' assembly.
    ''' </summary>
    Private Shared _AssemblyPath As String = IO.Path.GetDirectoryName([System].Reflection.Assembly.GetExecutingAssembly().Location)
    Private Shared _LogFilePath As String = IO.Path.Combine(_AssemblyPath, "log.xml")

    Public Shared Sub AddLogEntry(pDataLoadInfo As [Global].DataLoadInfo, pKey As String)
      Try
        Dim lLogFile = GetLogFile()
        Dim lElement = New XElement("dataload")
        lElement.Add(New XAttribute("key", pKey))
        lElement.Add(New XElement("date", Date.Now))
        lElement.Add(New XElement("name", pDataLoadInfo.DataCloneName))
        lElement.Add(New XElement("type", pDataLoadInfo.DataConnectionType))
        lElement.Add(New XElement("status", "started"))
        lLogFile.Root.Add(lElement)
        ' Caps the file at 50 entries. Adding the 51st removes the first entry, which is the
        ' oldest because entries are only ever appended.
        If lLogFile.Root.Elements().Count > 50 Then
          lLogFile.Root.Elements().First().Remove()
        End If
        lLogFile.Save(_LogFilePath)

      Catch ex As Exception

      End Try
    End Sub

    Public Shared Sub UpdateLogEntry(pKey As String, pResult As DataLoaderResult)
      Try

        Dim lLogFile = GetLogFile()
        ' SingleOrDefault throws if two entries share the key, and the Catch below then leaves the
        ' file unchanged.
        Dim lElement = (From X As XElement In lLogFile.Root.Elements()
                        Where X.Attribute("key") = pKey).SingleOrDefault()

        ' The entry is absent if it was never added or has already been trimmed by the 50-entry
        ' cap.
        If lElement Is Nothing Then
          Return
        End If

        If pResult.ExitCode = 0 Then
          lElement.Element("status").Value = "ok"
        Else
          ' A failing run stores the numeric exit code in place of "ok". For example, exit code 3
          ' leaves the status as "3".
          lElement.Element("status").Value = pResult.ExitCode
        End If

        lElement.Add(New XElement("output", pResult.OutputLog))
        lLogFile.Save(_LogFilePath)
      Catch ex As Exception

      End Try
    End Sub

    Public Shared Function GetLogFile() As XDocument
      ' Creating the file on first use guarantees a document with a log root, which both writers
      ' add to.
      If Not IO.File.Exists(_LogFilePath) Then
        Return CreateLogFile()
      End If
      Return XDocument.Load(_LogFilePath)
    End Function

    Private Shared Function CreateLogFile() As XDocument
      Dim lLogFile = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"),
                                   New XElement("log"))
      lLogFile.Save(_LogFilePath)
      Return lLogFile
    End Function
  End Class

  Public Class Server
    ''' <summary>
    ''' Unless they are passed explicitly, the compiler fills in the caller's member name and file
    ''' path at each call site.
    ''' </summary>
    Public Shared Sub AddLogEntry(pSessionKey As String, pMessage As String, pException As Exception, Optional pSeverity As Enums.LogSeverity = Enums.LogSeverity.Error, <Runtime.CompilerServices.CallerMemberName> Optional pMemberName As String = Nothing, <Runtime.CompilerServices.CallerFilePath> Optional pSourceFilename As String = Nothing)
      Try
        Dim lSerializer As Script.Serialization.JavaScriptSerializer = New Script.Serialization.JavaScriptSerializer()
        Dim lJson As String = lSerializer.Serialize(New With {.Message = pMessage,
                                                              .Exception = GetFullExceptionMessage(pException),
                                                              .Severity = pSeverity,
                                                              .Token = MachineInfo.CurrentToken(),
                                                              .MethodeName = pMemberName,
                                                              .SourceCodeFileName = pSourceFilename})

        Dim lRequest As AdvancedHttpWebRequest

        lRequest = New AdvancedHttpWebRequest(Configuration.RegionWsUrl + "/DataLoader/Log", "GET", "gzip, deflate")


        Configuration.ApplyProxySettings(lRequest.Base)
        lRequest.SetAuthorization(pSessionKey)
        lRequest.Method = "POST"
        lRequest.SetContent("application/json", lJson)
        lRequest.Send()
      Catch ex As Exception
      End Try
    End Sub

    Private Shared Function GetFullExceptionMessage(pException As Exception) As String
      Dim lFullMessage As String = String.Empty

      ' Walks the InnerException chain from outer to inner. Each level adds its ToString text,
      ' then one line per Data entry in the form - 'key': 'value', then a blank line. An exception
      ' with one inner exception yields two such blocks.
      While pException IsNot Nothing
        lFullMessage += pException.ToString() + vbCrLf

        If pException.Data IsNot Nothing Then
          Dim lEnumerator As IDictionaryEnumerator = pException.Data.GetEnumerator()
          While lEnumerator.MoveNext()
            Dim lKeyValue As Object = lEnumerator.Current

            lFullMessage += $"- '{lKeyValue.Key}': '{lKeyValue.Value}'" + vbCrLf
          End While
        End If

        pException = pException.InnerException

        lFullMessage += vbCrLf
      End While

      Return lFullMessage
    End Function
  End Class
End Module
End Namespace
