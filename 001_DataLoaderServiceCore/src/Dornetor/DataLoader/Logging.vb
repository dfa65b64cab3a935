' Records data-load runs in a local XML file and sends diagnostic messages to a remote web
' service. Client keeps log.xml next to the running assembly. AddLogEntry adds a 'started' entry
' under a key chosen by the caller, and UpdateLogEntry later finds that same key to set the final
' status and output, so both calls must use the same key. Server packs a message, the full
' exception chain and the caller's details into JSON and posts it with the session cookie. Each
' public logging method catches and drops its own exceptions, so a logging failure never reaches
' the caller.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.Linq
Imports Dornetor.WebRequests

Namespace Dornetor.DataLoader
Public Module Logging
    Public Class Client
        ''' <summary>
        ''' The log file sits in the folder of the executing assembly, not the process working
        ''' directory.
        ''' </summary>
        Private Shared _AssemblyPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Private Shared _LogFilePath As String = _AssemblyPath & "\log.xml"

        ''' <summary>
        ''' Loads the file, appends one entry and saves it in a single pass, then trims the root so
        ''' the file keeps at most 50 entries.
        ''' </summary>
        Public Shared Sub AddLogEntry(ByVal pDataLoadInfo As DataLoadInfo, ByVal pKey As String)
            Try
                Dim xDoc As XDocument = GetLogFile()
                Dim newEntry As XElement = New XElement("dataload")
                newEntry.Add(New XAttribute("key", pKey))
                newEntry.Add(New XElement("date", DateTime.Now))
                newEntry.Add(New XElement("name", pDataLoadInfo.DataCloneName))
                newEntry.Add(New XElement("type", pDataLoadInfo.DataConnectionType))
                newEntry.Add(New XElement("status", "started"))
                xDoc.Root.Add(newEntry)
                ' Only one element is dropped per call: with 50 entries, adding a 51st removes the
                ' first (oldest) and 50 are saved.
                If xDoc.Root.Elements.Count > 50 Then
                    xDoc.Root.Elements.First().Remove()
                End If
                xDoc.Save(_LogFilePath)
            Catch ex As Exception

            End Try
        End Sub

        Public Shared Sub UpdateLogEntry(ByVal pKey As String, ByVal pResult As DataLoaderResult)

            Try
                Dim xDoc As XDocument = GetLogFile()
                ' Matches on the key attribute. An unknown key just returns. If two entries share
                ' the key, SingleOrDefault throws and the catch leaves the file unchanged.
                Dim currentEntry As XElement = (From X As XElement In xDoc.Root.Elements Where X.Attribute("key").Value = pKey).SingleOrDefault()
                If currentEntry Is Nothing Then
                    Return
                End If

                ' Exit code 0 is written as 'ok'; any other code is stored as its number, so exit
                ' code 3 becomes '3'.
                If pResult.ExitCode = 0 Then
                    currentEntry.Element("status").Value = "ok"
                Else
                    currentEntry.Element("status").Value = pResult.ExitCode.ToString()
                End If

                currentEntry.Add(New XElement("output", pResult.OutputLog))
                xDoc.Save(_LogFilePath)
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' On first use this creates and saves an empty log with a 'log' root, so callers can
        ''' always add to Root.
        ''' </summary>
        Public Shared Function GetLogFile() As XDocument
            If Not File.Exists(_LogFilePath) Then
                Return CreateLogFile()
            Else
                Return XDocument.Load(_LogFilePath)
            End If
        End Function

        Private Shared Function CreateLogFile() As XDocument
            Dim xDoc As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"), New XElement("log"))
            xDoc.Save(_LogFilePath)
            Return xDoc
        End Function

    End Class

    Public Class Server


        ''' <summary>
        ''' When the last two parameters are omitted, they are filled in with the calling member's
        ''' name and its source file path.
        ''' </summary>
        Public Shared Sub AddLogEntry(ByVal pSessionKey As String, ByVal pMessage As String, ByVal pException As Exception, ByVal pSeverity As Integer, <CallerMemberName> Optional pMemberName As String = Nothing, <CallerFilePath> Optional ByVal pSourceFilename As String = Nothing)
            Try
                Dim js As JavaScriptSerializer = New JavaScriptSerializer()
                Dim message As String = js.Serialize(New With {.Message = pMessage, .Exception = GetFullExceptionMessage(pException), .Severity = pSeverity, .Token = MachineInfo.CurrentToken, .MemberName = pMemberName, .SourceFilename = pSourceFilename})
                ' The request goes to the regional service's /DataLoader/Log path. It is built as
                ' GET and switched to POST before the JSON body is attached.
                Dim req As AdvancedHttpWebRequest = New AdvancedHttpWebRequest(Configuration.RegionWsUrl + "/DataLoader/Log", "GET", "gzip, deflate")
                Configuration.ApplyProxySettings(req.Base)
                req.SetCookie("i_session", pSessionKey)
                req.Method = "POST"
                req.SetContent("application/json", message)
                req.Send()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Walks the InnerException chain from outer to inner. For each exception it writes its
        ''' text, then its Data pairs as "- 'key': 'value'" lines, then a blank line. An exception
        ''' with one inner exception gives two such blocks, and Nothing gives an empty string.
        ''' </summary>
        Private Shared Function GetFullExceptionMessage(ByVal pException As Exception) As String
            Dim result As String = String.Empty
            Do While pException IsNot Nothing
                result = result & pException.ToString() & vbCrLf
                If (pException.Data IsNot Nothing) Then
                    For Each key As Object In pException.Data.Keys
                        result = result & String.Format("- '{0}': '{1}'", key, pException.Data(key)) & vbCrLf
                    Next
                End If
                result = result & vbCrLf

                pException = pException.InnerException
            Loop
            Return result
        End Function

    End Class
End Module
End Namespace
