' Streams the rows of a user query from an Oracle source into a load target, and provides the
' service list, connection test, preview, table list and column list used around a load.
' DoDataLoad follows a fixed order: open the connection, try to read the version, run the query,
' build metadata from the reader and call InitializeDataLoad. It then copies numbered rows into
' batches handed to DataHelper.SendData. All batches share one ThreadedDataLoading instance, whose
' row total is returned after it finishes.
Imports Devart.Data.Oracle
Imports [Global]

Namespace DataLoaderServiceCore
Public Module DataSourceOracle

    Public Function DoDataLoad(dataLoader As DataLoader) As Integer

        Try
            Dim initDataLoadParams As New InitializeDataLoadParameters

            'Data Ready for writing into Talvolio
            Dim dataToSend As List(Of Object) = Nothing
            ' Built outside the connection block because the last partial batch is sent, and the
            ' total is read, after the connection is disposed.
            Dim dtl As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism)

            Using connection As OracleConnection = OracleHelper.GetConnection(dataLoader.DataLoadInfo)

                dataLoader.Result.OutputLog.NewLine("Connecting to your database... ")

                DataLoadHelper.TryOpenConnection(connection)

                dataLoader.Result.OutputLog.Write("OK")

                'Retrieve database version
                Try
                    ' v$version can hold several lines, but ExecuteScalar keeps only the first
                    ' column of the first row. Any error is ignored, so the version simply stays
                    ' unset.
                    Using cmd As New OracleCommand("select * from v$version", connection)
                        initDataLoadParams.DatabaseVersion = CStr(cmd.ExecuteScalar)
                    End Using

                Catch

                End Try

                dataLoader.Result.OutputLog.NewLine("Executing your query... ")

                ' CommandTimeout is narrowed with CInt, so a value beyond the Integer range throws
                ' OverflowException, which ends up in the outer catch.
                Using cmd As New OracleCommand(dataLoader.DataLoadInfo.Query, connection) With {
                    .CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)}
                    Using dr As OracleDataReader = cmd.ExecuteReader()

                        dataLoader.Result.OutputLog.Write("OK")

                        'This datatable will have columns for Oracle
                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, 0, dataLoader.Result, True)

                        'Get metadata columns
                        initDataLoadParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                        ' Must run before the first SendData, which receives
                        ' dataLoader.DataLoadTable.
                        dataLoader.InitializeDataLoad(initDataLoadParams)

                        dataLoader.Result.OutputLog.NewLine("Copying...")

                        Dim line As Long = 1
                        While dr.Read

                            'line + variables
                            Dim row(dr.FieldCount) As Object

                            ' Slot 0 of the FieldCount + 1 slot array carries a 1-based row
                            ' number, and each field moves one slot right: field i lands at i + 1.
                            row(0) = line
                            line = line + 1

                            For i = 0 To dr.FieldCount - 1
                                row(i + 1) = dr.Item(i)
                            Next

                            ' A fresh list follows every send instead of a Clear, so a list
                            ' already given to SendData is not modified here.
                            If dataToSend Is Nothing Then dataToSend = New List(Of Object)
                            dataToSend.Add(row)

                            ' Only an exact match triggers a send. With an UploadBatchSize of 0 or
                            ' below, no batch ever fills, no abort check runs, and all rows go in
                            ' the single send after the loop.
                            If dataToSend.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

                                If dataLoader.MustAbort Then
                                    ' The command is cancelled before the thrown exception unwinds
                                    ' the reader and connection Using blocks. The filled batch is
                                    ' not sent.
                                    cmd.Cancel()

                                    'This exception gets caught right below and handled gracefully
                                    Throw New Exception(Messages.Abort)
                                End If

                                DataHelper.SendData(dataToSend, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dtl)
                                dataToSend = Nothing
                            End If
                        End While
                    End Using
                End Using
            End Using


            'Any rows left?
            If dataToSend IsNot Nothing Then
                DataHelper.SendData(dataToSend, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dtl)
            End If

            'Wait for all the threads to be finished before returning
            dtl.WaitUntilFinished()

            Return dtl.RowsLoaded

        Catch ex As Exception
            ' Errors that are already coded, whose message is a number, are rethrown as they are.
            If IsNumeric(ex.Message) Then Throw

            dataLoader.Result.OutputLog.NewLine("Error in loading process.")

            ' Which code is used depends only on whether DataLoadTable has been set by the time of
            ' the failure.
            If dataLoader.DataLoadTable Is Nothing Then
                Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.OracleDataLoadInitializationFailed), ex)
            End If

            Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.OracleDataLoadLoopFailed), ex)

        End Try

    End Function

    ''' <summary>
    ''' OracleException passes through unchanged. Other errors are logged under the session key and
    ''' rethrown as a generic exception wrapping the cause.
    ''' </summary>
    Public Function GetServices(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return OracleHelper.GetServices(pDataLoadInfo)

        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
            Throw New Exception("An unknown error occurred while listing the databases.", ex)
        End Try
    End Function

    ''' <summary>
    ''' ArgumentException also passes through unchanged here, alongside OracleException. Only other
    ''' errors are logged and wrapped.
    ''' </summary>
    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            OracleHelper.TestConnection(pDataLoadInfo)

        Catch ex As OracleException
            Throw
        Catch ex As ArgumentException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw New Exception("An unknown error occurred while testing the connection.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to PREVIEW_ROW_COUNT when MaxRows has no value. Helper exceptions are not caught.
    ''' </summary>
    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
        Return OracleHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return OracleHelper.GetTables(pDataLoadInfo)

        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return OracleHelper.GetTableColumns(pDataLoadInfo)

        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
        End Try
    End Function

End Module
End Namespace
