' Loads the output of a MongoDB shell script into a DataLoader in batches, and wraps the shell
' helper's connection test and catalog listings with logging. LoadData passes a callback to
' MongoDBShellHelper.ExecuteScript, and that callback receives each output string. Each string is
' added to a shared list as a pair of {running index, text}. The sendData lambda initializes the
' load while no DataLoadTable exists, checks for abort and then sends the batch. The list is reset
' after each full batch, and any remainder is sent after the script returns. TestConnection logs
' every exception before rethrowing it; the listing methods rethrow DornetorException unlogged and
' log the others.
Imports Dornetor.Exceptions

Namespace Dornetor.DataLoader
Public Module DataSourceMongoDBShell
    Public Sub LoadData(dataLoader As DataLoader)
        ' One-based running row counter shared with the callback. It is stored in each row, and it
        ' makes "OK" appear only for the first output.
        Dim i = 1L
        ' The current batch, shared by the callback and sendData. Nothing means no rows are
        ' pending, so the final flush is skipped when the script printed nothing or the last batch
        ' was exactly full.
        Dim rows As List(Of Object) = Nothing

        'Connect to your database
        dataLoader.Result.OutputLog.NewLine($"Connect to MongoDB database '{dataLoader.DataLoadInfo.Server}'", , , , False)

        'Read the database version
        Dim parameters = New InitializeDataLoadParameters()
        Try
            ' A failing version query is swallowed, so DatabaseVersion stays unset and the load
            ' goes on.
            parameters.DatabaseVersion = MongoDBShellHelper.ExecuteScript("db.version()", dataLoader.DataLoadInfo).Trim()
        Catch ex As Exception
        End Try

        Dim sendData As VoidCallback =
            Sub()
                If dataLoader.DataLoadTable Is Nothing Then
                    ' Joins the text half of each pair into a bracketed list. For example, outputs
                    ' a and b give "[a,b]".
                    parameters.Sample = $"[{String.Join(",", rows.Select(Function(row) CType(row, Object())(1)))}]" 'Take second element from every row.
                    dataLoader.InitializeDataLoad(parameters)
                End If

                If dataLoader.MustAbort Then
                    ' Checked before every send, so the exception leaves through the callback or
                    ' the final flush.
                    Throw New DornetorException(4)
                End If

                dataLoader.SendDataAsync(rows, True)
            End Sub

        'Execute query and estimate number of lines with the first execution of the query
        dataLoader.Result.OutputLog.NewLine($"Execute the query ")
        MongoDBShellHelper.ExecuteScript(dataLoader.DataLoadInfo.Query, dataLoader.DataLoadInfo, Nothing,
            Function(Output As String)
                If i = 1 Then
                    dataLoader.Result.OutputLog.Write("OK")
                End If

                If rows Is Nothing Then
                    rows = New List(Of Object)
                End If

                rows.Add(New Object() {i, Output})

                'LoadData data and delete current rows DataTable
                i += 1
                If rows.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
                    sendData()
                    ' A fresh list is created for the next output, so the list just passed to
                    ' SendDataAsync is not added to afterwards.
                    rows = Nothing
                End If

                Return True
            End Function)

        ' Sends the partial last batch. For example, 2500 lines with a batch size of 1000 leave
        ' 500 rows here.
        If rows IsNot Nothing Then
            sendData()
        End If

    End Sub

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            MongoDBShellHelper.TestConnection(pDataLoadInfo)
        Catch ex As DornetorException 'User exception
            ' Unlike the other wrappers, this one logs DornetorException too before rethrowing it.
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An error occurred while testing a connection.", ex)
            Throw
        Catch ex As Exception 'System exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw
        End Try
    End Sub

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            GetTables = MongoDBShellHelper.GetTables(pDataLoadInfo)
        Catch ex As DornetorException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw
        End Try
    End Function

    Public Function GetDatabases(dataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return MongoDBShellHelper.GetDatabases(dataLoadInfo)
        Catch ex As DornetorException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(dataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
            Throw
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return MongoDBShellHelper.GetTableColumns(pDataLoadInfo)
        Catch ex As DornetorException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw
        End Try
    End Function
End Module
End Namespace
