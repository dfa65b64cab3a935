' Copies the rows of a user query from a MongoDB source into a load target, and offers the calls
' used around a load: connection test, preview, table list and column list. DoDataLoad opens the
' connection and tries to read a version string. It then runs the query, takes column metadata
' from the reader and calls InitializeDataLoad before sending rows in batches through
' DataHelper.SendData to one ThreadedDataLoading instance. The other methods forward to
' MongoDBHelper and decide which errors pass through unchanged.
Imports System.Data.CData.MongoDB
Imports [Global]

Namespace DataLoaderServiceCore
Public Module DataSourceMongoDB

    ''' <summary>
    ''' The result is the loaded-row total kept by the threaded loader. A failure leaves as an
    ''' exception whose message is a numeric error code (CStr of an enum value), with the cause as
    ''' its inner exception.
    ''' </summary>
    Public Function DoDataLoad(dataLoader As DataLoader) As Integer

        Try
            Dim initDataLoadParams As New InitializeDataLoadParameters

            'Data Ready for writing into Talvolio
            Dim dataToSend As List(Of Object) = Nothing
            Dim dtl As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism)

            Using connection As MongoDBConnection = MongoDBHelper.GetConnection(dataLoader.DataLoadInfo)
                dataLoader.Result.OutputLog.NewLine("Connecting to your database... ")

                DataLoadHelper.TryOpenConnection(connection)

                dataLoader.Result.OutputLog.Write("OK")

                'Retrieve database version
                Try
                    ' Best effort: ExecuteScalar returns the first column of the first row. Any
                    ' failure is swallowed, so DatabaseVersion stays unset and the load goes on.
                    Using cmd As New MongoDBCommand("SELECT VERSION()", connection)
                        initDataLoadParams.DatabaseVersion = CStr(cmd.ExecuteScalar)
                    End Using

                Catch

                End Try

                dataLoader.Result.OutputLog.NewLine("Executing your query... ")

                Using cmd As New MongoDBCommand(dataLoader.DataLoadInfo.Query, connection) With {
                    .CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)}
                    Using dr As MongoDBDataReader = cmd.ExecuteReader()
                        dataLoader.Result.OutputLog.Write("OK")


                        'This datatable will have columns for Mongo
                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, 0, dataLoader.Result, True)

                        'Get metadata columns
                        initDataLoadParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                        dataLoader.InitializeDataLoad(initDataLoadParams)

                        dataLoader.Result.OutputLog.NewLine("Copying...")

                        Dim line As Long = 1

                        While dr.Read

                            'line + variables
                            Dim row(dr.FieldCount) As Object

                            ' Dim row(n) gives n + 1 slots, so with 3 fields a row is {number,
                            ' field0, field1, field2}, and numbering starts at 1.
                            row(0) = line
                            line = line + 1

                            For i = 0 To dr.FieldCount - 1
                                row(i + 1) = dr.Item(i)
                            Next


                            If dataToSend Is Nothing Then dataToSend = New List(Of Object)
                            dataToSend.Add(row)

                            ' The test is exact equality, so a batch goes out every
                            ' UploadBatchSize rows. With a size of 0 or less no batch ever fills,
                            ' and every row waits for the send after the loop.
                            If dataToSend.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

                                ' Abort is checked only when a batch fills. The full batch is then
                                ' dropped, and no check is made for the final partial batch.
                                If dataLoader.MustAbort Then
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
                ' Sends the partial batch, which holds every row when fewer than UploadBatchSize
                ' were read. By this point the connection is already closed.
                DataHelper.SendData(dataToSend, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dtl)
            End If

            'Wait for all the threads to be finished before returning
            dtl.WaitUntilFinished()

            ' Read only after WaitUntilFinished, so batches still being loaded are counted.
            Return dtl.RowsLoaded

        Catch ex As Exception

            ' A numeric message means the error is already coded, as thrown below, so it passes
            ' through without being wrapped again.
            If IsNumeric(ex.Message) Then Throw

            dataLoader.Result.OutputLog.NewLine("Error in loading process.")

            ' The same failure counts as an initialization failure while DataLoadTable is Nothing
            ' and as a loop failure once it is set.
            If dataLoader.DataLoadTable Is Nothing Then
                Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.MongoDBDataLoadInitializationFailed), ex)
            End If

            Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.MongoDBDataLoadLoopFailed), ex)

        End Try

    End Function

    ''' <summary>
    ''' MongoDBException is rethrown untouched. Any other exception is logged under the session key
    ''' and replaced by a generic message that keeps the cause as its inner exception.
    ''' </summary>
    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            MongoDBHelper.TestConnection(pDataLoadInfo)

        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw New Exception("An unknown error occurred while testing the connection.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' MaxRows is used when it has a value, otherwise PREVIEW_ROW_COUNT. Nothing is caught, so
    ''' helper exceptions reach the caller unwrapped.
    ''' </summary>
    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
        Return MongoDBHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return MongoDBHelper.GetTables(pDataLoadInfo)

        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return MongoDBHelper.GetTableColumns(pDataLoadInfo)

        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
        End Try
    End Function

End Module
End Namespace
