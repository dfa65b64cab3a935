' Uploads batches of rows to the regional web service and turns directory search results into a
' DataTable. The public SendData hands each batch to a ThreadedDataLoading instance, which runs it
' on a BackgroundWorker that serializes the rows with BinaryFormatter and passes them to
' WriteDataToWebService. That method retries the gzip-compressed PUT built by the private SendData
' and logs the final failure to the result. Callers queue batches through SendData and then must
' call WaitUntilFinished, which blocks until every worker has ended and rethrows the error a
' worker recorded.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.IO.Compression
Imports System.DirectoryServices
Imports System.Data
Imports System.ComponentModel
Imports System.Net
Imports System.Threading

Namespace DataLoaderServiceCore
Public Module DataHelper
    Public Const PREVIEW_ROW_COUNT As Integer = 200

    ''' <summary>
    ''' i counts failed attempts, and success sets it to 3 to leave the loop. Three failures go i=1
    ''' (wait), i=2 (wait), i=3 (log, set the exit code, rethrow), so there are at most three
    ''' attempts and two one-minute pauses.
    ''' </summary>
    Public Sub WriteDataToWebService(pData As Byte(), pDataLoadTable As String, pSessionKey As String,
                                     pResult As DataLoaderResult, Optional pJson As Boolean = False)
        If pDataLoadTable Is Nothing Then Throw New ArgumentNullException("pDataLoadTable",
                                                                          "The DataLoad has not been initialized.")
        Dim i = 0
        Do
            Try
                SendData(pData, pDataLoadTable, pSessionKey, pJson)
                i = 3 'in case of sucess
            Catch ex As Exception
                Dim webEx As WebException = TryCast(ex, WebException)
                If webEx IsNot Nothing AndAlso webEx.Response IsNot Nothing Then
                    Dim Response As HttpWebResponse = TryCast(webEx.Response, HttpWebResponse)
                    If Response IsNot Nothing Then
                        ' Status 491 is rethrown at once with no retry and no log entry, because
                        ' retrying with the same session key cannot succeed.
                        If Response.StatusCode = 491 Then
                            'Invalid session key, new key required 
                            Throw
                        End If
                    End If
                End If
                i += 1
                If i = 3 Then
                    pResult.OutputLog.Write("An error occurred while uploading the data to the web service.", Enums.FormattingOptions.Bold)
                    If ex.Message IsNot Nothing Then
                        pResult.OutputLog.Write(ex.Message, Enums.FormattingOptions.Bold)
                    End If
                    pResult.ExitCode = Enums.ErrorCodes.DataLoader.WritingDataToWebServiceFailed
                    Throw
                Else
                    ' The failed response is closed before the pause so its connection is not held
                    ' during the minute of waiting.
                    If webEx IsNot Nothing AndAlso webEx.Response IsNot Nothing Then webEx.Response.Close()
                    Threading.Thread.Sleep(60000)
                End If
            End Try
        Loop While i < 3
    End Sub

    Private Sub SendData(pData As Byte(), pDataLoadTable As String, pSessionKey As String, Optional pJson As Boolean = False)
        ' The request is created as GET and switched to PUT below. Chunked sending lets the
        ' compressed body be streamed without knowing its length in advance.
        Dim newUploadWebRequest =
                New AdvancedHttpWebRequest(Configuration.RegionWsUrl & "/DataLoader/" & pDataLoadTable & "/SendData" & If(pJson, "?json=true", Nothing), "GET", "gzip, deflate")
        Configuration.ApplyProxySettings(newUploadWebRequest.Base)
        newUploadWebRequest.Base.SendChunked = True
        newUploadWebRequest.Method = "PUT"
        newUploadWebRequest.SetAuthorization(pSessionKey)
        newUploadWebRequest.Headers("DataCompressed") = [Boolean].TrueString
        newUploadWebRequest.Headers("Content-Type") = "application/octet-stream"
        ' Both Using blocks must end before Send, so that the gzip stream writes its final block
        ' and the request stream is closed.
        Using reqStream = newUploadWebRequest.Base.GetRequestStream()
            Using zipStream = New GZipStream(reqStream, CompressionMode.Compress)
                zipStream.Write(pData, 0, pData.Length)
            End Using
        End Using
        newUploadWebRequest.Send()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null input. BinaryFormatter throws if any object in the graph is not
    ''' serializable.
    ''' </summary>
    Public Function SerializeToByteArray(pObject As [Object]) As Byte()
        If pObject Is Nothing Then Return Nothing
        Dim bf As New BinaryFormatter()
        Dim ms As New MemoryStream()
        bf.Serialize(ms, pObject)
        Return ms.ToArray()
        End Function

    ''' <summary>
    ''' Columns are the union of property names across all results. Rows added before a new column
    ''' appears hold DBNull in it. With schemaOnly the table gets its columns but no rows.
    ''' </summary>
    Public Function ToDataTable(results As SearchResultCollection, Optional schemaOnly As Boolean = False) As DataTable
        Dim tbl As New DataTable
        For Each sr As SearchResult In results
            ' sr.Properties.PropertyNames and sr.Properties(property name string) are both slow
            ' Instead, we add all keys to the datatable schema
            For Each k In sr.Properties.PropertyNames
                If Not tbl.Columns.Contains(k) Then tbl.Columns.Add(New DataColumn(k))
            Next
            ' When schemaOnly = True, we don't actually read the data from the search result collection
            If schemaOnly Then Continue For
            ' Once all columns are added, we can add the row
            Dim newRow As DataRow = tbl.NewRow
            For Each k In sr.Properties.PropertyNames
                ' A single value is stored as its raw object. Multiple values are joined as text,
                ' so "a","b" becomes "a, b, ", then "a, b," after the space trim, then "a, b". A
                ' property with no values gives an empty string.
                If sr.Properties(k).Count = 1 Then
                    newRow(k) = sr.Properties(k)(0)
                Else
                    ' When property is multi-value, concatenate all values
                    Dim mvValue As String = ""
                    For i = 0 To sr.Properties(k).Count - 1
                        mvValue &= sr.Properties(k)(i).ToString & ", "
                    Next
                    mvValue = mvValue.TrimEnd(" ")
                    mvValue = mvValue.TrimEnd(",")
                    newRow(k) = mvValue
                End If
            Next
            tbl.Rows.Add(newRow)
        Next
        Return tbl
    End Function

    Public Sub SendData(pRows As List(Of Object), pDataLoadTable As String, pSessionKey As String,
                        pResult As DataLoaderResult, pThreadedDataLoading As ThreadedDataLoading)
        ' A failure recorded by an earlier worker is thrown here, so no further batches are queued
        ' after an upload fails.
        If pDataLoadTable Is Nothing Then Throw New ArgumentNullException("pDataLoadTable",
                                                                          "The DataLoad has not been initialized.")

        If pThreadedDataLoading.Error IsNot Nothing Then Throw pThreadedDataLoading.Error

        pThreadedDataLoading.StartNewThread(pRows, pDataLoadTable, pSessionKey, pResult)

    End Sub

    Public Class ThreadedDataLoading
        ''' <summary>
        ''' _ARE wakes StartNewThread whenever a worker ends and a slot may be free. _MRE is set
        ''' only when the running count reaches zero, which is what WaitUntilFinished waits for.
        ''' </summary>
        Private _ARE As New AutoResetEvent(False)
        Private _MRE As New ManualResetEvent(False)
        Private _MaxParallelism As Integer
        Private _Json As Boolean = False
        Private _SyncLock As New Object

        Private ThreadCount As Integer
        Private _RowsLoaded As Long
        Public ReadOnly Property RowsLoaded As Long
            Get
                Return _RowsLoaded
            End Get
        End Property
        Public Property [Error] As Exception

        Public Sub New(pMaxParallelism As Integer, Optional pJson As Boolean = False)
            _MaxParallelism = pMaxParallelism
            _Json = pJson
        End Sub

        Public Function CanStartNewThread() As Boolean
            Return Interlocked.Read(ThreadCount) < _MaxParallelism
        End Function

        Public Sub StartNewThread(pRows As List(Of Object), pDataLoadTable As String, pSessionKey As String,
                        pResult As DataLoaderResult)
            ' The lock lets only one caller wait for and claim a slot at a time, so two callers
            ' cannot both take the last free slot.
            SyncLock _SyncLock
                Do While Not CanStartNewThread()
                    _ARE.WaitOne()
                    _ARE.Reset()
                Loop
                Interlocked.Increment(ThreadCount)
            End SyncLock
            Dim worker = New BackgroundWorker
            AddHandler worker.DoWork, Sub(sender As Object, e As DoWorkEventArgs)
                                          ' With one worker, the start and finish messages share
                                          ' one line. With several workers, each batch logs one
                                          ' combined line, because their output would otherwise
                                          ' interleave.
                                          If _MaxParallelism = 1 Then pResult.OutputLog.NewLine($"Sending {pRows.Count} rows of data... ", True, Enums.FormattingOptions.None, False, False)
                                          Dim watch = New Stopwatch
                                          watch.Start()
                                          WriteDataToWebService(SerializeToByteArray(pRows), pDataLoadTable, pSessionKey, pResult, _Json)
                                          ' Rows are counted only after the upload returns. A
                                          ' batch that fails throws before this line, so
                                          ' RowsLoaded counts only rows that were sent.
                                          Interlocked.Add(_RowsLoaded, pRows.Count)
                                          If _MaxParallelism = 1 Then
                                              pResult.OutputLog.Write($"done in {watch.Elapsed.TotalSeconds.ToString("F2")}s ({Interlocked.Read(_RowsLoaded)} rows total sent)", Enums.FormattingOptions.None)
                                          Else
                                              pResult.OutputLog.NewLine($"Sent {pRows.Count} rows of data... done in {watch.Elapsed.TotalSeconds.ToString("F2")}s ({Interlocked.Read(_RowsLoaded)} rows total sent)", True, Enums.FormattingOptions.None, False, False)
                                          End If
                                      End Sub
            ' This runs after DoWork ends, including when it threw. A later error overwrites an
            ' earlier one. _ARE is set on every completion, while _MRE is set only by the worker
            ' that brings the count to zero.
            AddHandler worker.RunWorkerCompleted, Sub(sender As Object, e As RunWorkerCompletedEventArgs)
                                                      If e.Error IsNot Nothing Then
                                                          [Error] = e.Error
                                                      End If
                                                      If Interlocked.Decrement(ThreadCount) = 0 Then _MRE.Set()
                                                      _ARE.Set()
                                                  End Sub
            worker.RunWorkerAsync()
        End Sub

        Public Sub WaitUntilFinished()
            ' The reset clears a signal left from an earlier run. If no worker is running, the
            ' method returns at once, or rethrows the stored error, without waiting.
            _MRE.Reset()
            If Interlocked.Read(ThreadCount) > 0 Then
                _MRE.WaitOne()
            End If
            If [Error] IsNot Nothing Then Throw [Error]
        End Sub
    End Class
End Module
End Namespace
