Imports Devart.Data.Oracle

Namespace Dornetor.DataLoader
''' <summary>
''' Each public member hands work for one Oracle data source to OracleHelper or DataLoader; the
''' listing and testing members log unexpected exception types under the session key before
''' rethrowing them.
''' </summary>
Public Module DataSourceOracle

    Public Sub LoadData(dataLoader As DataLoader)
        'Connect to your database
        dataLoader.Result.OutputLog.NewLine($"Connect to Oracle database '{dataLoader.DataLoadInfo.Server}'")
        Using conn As OracleConnection = OracleHelper.GetConnection(dataLoader.DataLoadInfo, False)
            conn.Open()
            dataLoader.Result.OutputLog.WriteElapsedTime()
            ' Collects the database version and, once the query has run, the table metadata of its
            ' result, so both reach InitializeDataLoad in a single call.
            Dim parameters = New InitializeDataLoadParameters

            Try
                ' v$version returns several rows, and ExecuteScalar keeps only the first column of
                ' the first row. Any failure, such as having no access to the view, is ignored.
                Using cmdVersion As New OracleCommand("select * from v$version", conn)
                    parameters.DatabaseVersion = cmdVersion.ExecuteScalar()?.ToString()
                End Using
            Catch ex As Exception
            End Try

            'Execute the query and estimate number of lines with the first execution of the query
            dataLoader.Result.OutputLog.NewLine("Execute the query")
            Using cmd As New OracleCommand(dataLoader.DataLoadInfo.Query, conn)
                ' CInt rounds a fractional value to the nearest integer, with halves going to even
                ' (2.5 becomes 2), and throws OverflowException outside the Integer range.
                cmd.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)

                Using reader As OracleDataReader = cmd.ExecuteReader()
                    dataLoader.Result.OutputLog.WriteElapsedTime()
                    ' The metadata must reach InitializeDataLoad before LoadDataFromDataReader
                    ' goes on with the same open reader.
                    Dim table = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result.OutputLog, True, True, True, "oracle")
                    parameters.TableMetaData = DataLoadHelper.GetTableMetaData(table)
                    dataLoader.InitializeDataLoad(parameters)

                    ' When this returns, the nested Using blocks dispose the reader, then the
                    ' command, then the connection.
                    dataLoader.LoadDataFromDataReader(reader, cmd)
                End Using
            End Using
        End Using
    End Sub

    Public Function GetServices(pDataLoadInfo As DataLoadInfo) As List(Of String)
        ' OracleException is rethrown as is, so driver errors reach the caller without a log
        ' entry; any other exception is logged with the session key and then rethrown by Throw,
        ' which keeps its original stack trace.
        Try
            Return OracleHelper.GetServices(pDataLoadInfo)
        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
            Throw
        End Try
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        ' ArgumentException joins OracleException among the types passed on without logging.
        Try
            OracleHelper.TestConnection(pDataLoadInfo)
        Catch ex As OracleException
            Throw
        Catch ex As ArgumentException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw
        End Try
    End Sub

    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        ' MaxRows falls back to 200 rows when it is not set.
        Return OracleHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        ' Same handling as GetServices: only non-Oracle exceptions are logged, and all are
        ' rethrown.
        Try
            Return OracleHelper.GetTables(pDataLoadInfo)
        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        ' Same handling as GetServices, with a message naming the column listing.
        Try
            Return OracleHelper.GetTableColumns(pDataLoadInfo)
        Catch ex As OracleException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw
        End Try
    End Function
End Module
End Namespace
