' Builds a mongo shell command-line argument string from option names and values, and wraps each
' value in double quotes. For the certificate and CA options, the value is content. That content
' is written to a temporary file, and the file's path replaces the value. Dispose deletes those
' files, so dispose the builder only after the shell has read them.
Imports System.IO

Public Class MongoShellArgumentBuilder
    Implements IDisposable
    Private options As Dictionary(Of String, String)
    Private disposedValue As Boolean

    Dim PEMFilePath As String
    Dim CAFilePath As String

    Public Sub New(defaultOptions As Dictionary(Of String, String))
        options = defaultOptions
    End Sub

    Public Sub New()
        options = New Dictionary(Of String, String)
    End Sub

    Public Shared Function DoubleQuotedString(pString As String) As String
        Dim retVal As String

        If pString Is Nothing Then
            retVal = Nothing
        Else
            ' Embedded quotes are doubled, e.g. a"b becomes "a""b".
            retVal = """" & pString.Replace("""", """""") & """"
        End If

        Return retVal
    End Function

    Public Sub AddOption(mongoOption As String, value As String)
        ' The first value added for a name is kept, and later duplicates are silently ignored.
        If Not options.ContainsKey(mongoOption) Then
            ' A null or empty value drops the option unless it takes no value. In that case it is
            ' stored as Nothing, and ToString emits only the flag.
            If (MongoShellOptions.NoValueOptions().Contains(mongoOption) OrElse Not String.IsNullOrEmpty(value)) Then
                If mongoOption.Equals("tlsCertificateKeyFile") AndAlso Not String.IsNullOrEmpty(value) Then
                    PEMFilePath = Path.GetTempFileName()
                    File.AppendAllText(PEMFilePath, value)
                    value = PEMFilePath
                End If
                If mongoOption.Equals("tlsCAFile") AndAlso Not String.IsNullOrEmpty(value) Then
                    CAFilePath = Path.GetTempFileName()
                    File.AppendAllText(CAFilePath, value)
                    value = CAFilePath
                End If
                options.Add(mongoOption, DoubleQuotedString(value))
            End If
        End If
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If Not String.IsNullOrEmpty(CAFilePath) Then
                    File.Delete(CAFilePath)
                End If
                If Not String.IsNullOrEmpty(PEMFilePath) Then
                    File.Delete(PEMFilePath)
                End If
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Overrides Function ToString() As String
        ' Pairs follow dictionary enumeration order, e.g. --host "h" --port "1".
        Return String.Join(Space(1), options.Select(Function(kv) String.Format("--{0} {1}", kv.Key, kv.Value)))
    End Function
End Class
