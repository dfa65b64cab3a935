' Copies the rows of a user query from a PostgreSQL source into a load target, and offers the
' database list, connection test, preview, table list and column list used around a load.
' DoDataLoad does its connection work inside a callback that PostgreSqlHelper.ExecuteAction calls
' with a server name and a port. The connection is built from those two values together with
' DataLoadInfo. The callback writes into variables declared outside it, so the partial batch, the
' final send and the returned total all happen after ExecuteAction returns. Row values of several
' Npgsql geometric and network types are turned into strings before they are queued.
Imports Npgsql
Imports NpgsqlTypes
Imports System.Net.NetworkInformation
Imports [Global]

Namespace DataLoaderServiceCore
Public Module DataSourcePostgreSQL

    Public Function DoDataLoad(dataLoader As DataLoader) As Integer

        Try
            Dim initDataLoadParams As New InitializeDataLoadParameters

            'Data Ready for writing into Talvolio
            Dim dataToSend As List(Of Object) = Nothing
            Dim dtl As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism)

            ' dataToSend, initDataLoadParams and dtl are captured by this lambda, so whatever the
            ' callback leaves in them is seen by the code after this call.
            PostgreSqlHelper.ExecuteAction(dataLoader.DataLoadInfo, Function(server As String, boundPort As Integer)
                                                                        ' The connection target comes from the server and
                                                                        ' boundPort that ExecuteAction passes in, combined
                                                                        ' with DataLoadInfo inside GetConnection.
                                                                        Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoader.DataLoadInfo, server, boundPort)
                                                                            Try
                                                                                dataLoader.Result.OutputLog.NewLine("Connecting to your database... ")

                                                                                DataLoadHelper.TryOpenConnection(connection)

                                                                                dataLoader.Result.OutputLog.Write("OK")

                                                                                'Retrieve database version
                                                                                Try
                                                                                    ' Best effort: the first column of the first row
                                                                                    ' becomes DatabaseVersion. A failure is swallowed,
                                                                                    ' so the load proceeds without it.
                                                                                    Using cmd As New NpgsqlCommand("SELECT VERSION()", connection)
                                                                                        initDataLoadParams.DatabaseVersion = CStr(cmd.ExecuteScalar)
                                                                                    End Using

                                                                                Catch

                                                                                End Try

                                                                                dataLoader.Result.OutputLog.NewLine("Executing your query... ")

                                                                                ' The command is created from the connection itself,
                                                                                ' then given the query text and a timeout narrowed
                                                                                ' with CInt. A timeout outside the Integer range
                                                                                ' throws OverflowException.
                                                                                Using cmd As NpgsqlCommand = connection.CreateCommand
                                                                                    cmd.CommandText = dataLoader.DataLoadInfo.Query
                                                                                    cmd.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)

                                                                                    ' CommandBehavior.Default does not tie the
                                                                                    ' connection to the reader, so closing the reader
                                                                                    ' leaves the connection open until the Finally below
                                                                                    ' closes it.
                                                                                    Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                                                                                        dataLoader.Result.OutputLog.Write("OK")


                                                                                        'This datatable will have columns for PostgreSQL
                                                                                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, 0, dataLoader.Result, True)

                                                                                        'Get metadata columns
                                                                                        initDataLoadParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                                                                                        ' Runs once, after the metadata is read and before
                                                                                        ' any batch is sent with dataLoader.DataLoadTable.
                                                                                        dataLoader.InitializeDataLoad(initDataLoadParams)

                                                                                        dataLoader.Result.OutputLog.NewLine("Copying...")

                                                                                        Dim line As Long = 1
                                                                                        While dr.Read

                                                                                            'line + variables
                                                                                            Dim row(dr.FieldCount) As Object

                                                                                            ' Slot 0 holds the 1-based row number, and the row
                                                                                            ' has FieldCount + 1 slots. With 2 fields, the first
                                                                                            ' row is {1, a, b}.
                                                                                            row(0) = line
                                                                                            line = line + 1

                                                                                            For i = 0 To dr.FieldCount - 1
                                                                                                ' A NULL column value arrives as DBNull, whose type
                                                                                                ' matches none of the listed cases, so nulls are
                                                                                                ' copied unchanged by Case Else.
                                                                                                Dim t As Type = dr.Item(i).GetType

                                                                                                ' Select Case on a Type compares by equality, so
                                                                                                ' only these exact types are converted. A subclass,
                                                                                                ' or an array of them such as a point[] column,
                                                                                                ' falls to Case Else and is copied as is.
                                                                                                Select Case t

                                                                                                    ' PhysicalAddress is the reason for the
                                                                                                    ' System.Net.NetworkInformation import. The other
                                                                                                    ' listed types come from NpgsqlTypes.
                                                                                                    Case GetType(NpgsqlBox),
                                                                                                         GetType(NpgsqlCircle),
                                                                                                         GetType(NpgsqlPoint),
                                                                                                         GetType(NpgsqlLSeg),
                                                                                                         GetType(NpgsqlLine),
                                                                                                         GetType(NpgsqlPath),
                                                                                                         GetType(NpgsqlPolygon),
                                                                                                         GetType(NpgsqlInet),
                                                                                                         GetType(PhysicalAddress)

                                                                                                        'Convert these postgres types to string before copying them to our temp database

                                                                                                        row(i + 1) = dr.Item(i).ToString

                                                                                                    Case Else
                                                                                                        row(i + 1) = dr.Item(i)
                                                                                                End Select

                                                                                            Next

                                                                                            ' A new list starts after every send, so a list
                                                                                            ' already handed to SendData is not changed here.
                                                                                            If dataToSend Is Nothing Then dataToSend = New List(Of Object)
                                                                                            dataToSend.Add(row)

                                                                                            ' Exact match sends a batch every UploadBatchSize
                                                                                            ' rows. With a size of 1000 and 2500 rows, two
                                                                                            ' batches of 1000 go here and 500 go after the
                                                                                            ' callback. A size of 0 or less never matches, so
                                                                                            ' all rows wait for that last send.
                                                                                            If dataToSend.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

                                                                                                ' Abort is checked only when a batch fills. The full
                                                                                                ' batch is discarded, and the last partial batch is
                                                                                                ' never checked.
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

                                                                            Finally
                                                                                ' Closes the connection on every exit from the
                                                                                ' block, including the abort throw and query errors,
                                                                                ' before Using disposes it.
                                                                                connection.Close()
                                                                            End Try
                                                                        End Using

                                                                    End Function)

            'Any rows left?
            If dataToSend IsNot Nothing Then
                ' Runs after ExecuteAction has returned and the connection is closed. It sends the
                ' rows of a batch that never filled.
                DataHelper.SendData(dataToSend, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dtl)
            End If

            'Wait for all the threads to be finished before returning
            dtl.WaitUntilFinished()

            ' Read after WaitUntilFinished, so rows from batches still being loaded are included.
            Return dtl.RowsLoaded

        Catch ex As Exception
            ' A numeric message marks an error that is already coded, like those thrown below, so
            ' it is rethrown without a second wrap.
            If IsNumeric(ex.Message) Then Throw

            dataLoader.Result.OutputLog.NewLine("Error in loading process.")

            ' The code depends only on whether DataLoadTable was set when the failure happened:
            ' Nothing gives InitializationFailed, and a set table gives LoopFailed.
            If dataLoader.DataLoadTable Is Nothing Then
                Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.PostgreSQLDataLoadInitializationFailed), ex)
            End If

            Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.PostgreSQLDataLoadLoopFailed), ex)

        End Try

    End Function

    ''' <summary>
    ''' PostgresException passes through unchanged. Any other error is logged under the session key
    ''' and replaced by a generic exception that wraps it. The test, table and column calls below
    ''' follow the same split.
    ''' </summary>
    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return PostgreSqlHelper.GetDatabases(pDataLoadInfo, False)

        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
            Throw New Exception("An unknown error occurred while listing the databases.", ex)
        End Try
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            PostgreSqlHelper.TestConnection(pDataLoadInfo, False)

        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw New Exception("An unknown error occurred while testing the connection.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' MaxRows is used when it has a value, else PREVIEW_ROW_COUNT. Nothing is caught, so helper
    ''' exceptions reach the caller as thrown.
    ''' </summary>
    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
        Return PostgreSqlHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult, False)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return PostgreSqlHelper.GetTables(pDataLoadInfo, False)

        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return PostgreSqlHelper.GetTableColumns(pDataLoadInfo, False)

        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
        End Try
    End Function

End Module
End Namespace
