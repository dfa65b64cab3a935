' Loads a MySQL query result into a DataLoader and exposes the helper's connection test, preview
' and catalog calls. LoadData gives MySqlHelper.ExecuteAction a lambda, and ExecuteAction supplies
' the server and bound port used to build the connection. Inside the lambda, the code opens the
' connection, reads the server version and runs the query. It then reads a first table from the
' reader to get metadata, initializes the load and streams the rest of the reader through
' LoadDataFromDataReader. The nested Using blocks dispose the reader, command and connection only
' after streaming ends. The wrappers rethrow MySqlException unlogged and log other exceptions
' before rethrowing them.
Imports Devart.Data.MySql

Namespace Dornetor.DataLoader
Public Module DataSourceMySql

    Public Sub LoadData(dataLoader As DataLoader)
        'Connect to your database
        dataLoader.Result.OutputLog.NewLine("Connect to your database")
        MySqlHelper.ExecuteAction(dataLoader.DataLoadInfo,
            Function(server, boundPort)
                ' The connection is built from the server and port passed in by ExecuteAction, not
                ' taken directly from DataLoadInfo.
                Using conn As MySqlConnection = MySqlHelper.GetConnection(dataLoader.DataLoadInfo, server, boundPort, False)
                    MySqlHelper.OpenAndSetConnection(conn, dataLoader.DataLoadInfo)

                    dataLoader.Result.OutputLog.WriteElapsedTime()
                    Dim parameters = New InitializeDataLoadParameters

                    Try
                        Using cmdVersion As New MySqlCommand("SELECT VERSION()", conn)
                            ' ExecuteScalar can return Nothing, and ?. then leaves DatabaseVersion
                            ' Nothing. Any failure is swallowed so the load still runs.
                            parameters.DatabaseVersion = cmdVersion.ExecuteScalar()?.ToString()
                        End Using
                    Catch ex As Exception
                    End Try

                    'Execute the query and estimate number of lines with the first execution of the query
                    dataLoader.Result.OutputLog.NewLine("Execute the query")

                    Using cmd As New MySqlCommand(dataLoader.DataLoadInfo.Query, conn)
                        cmd.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)

                        Using reader As MySqlDataReader = cmd.ExecuteReader
                            dataLoader.Result.OutputLog.WriteElapsedTime()
                            ' The metadata table is read from the same reader that is streamed
                            ' later. InitializeDataLoad therefore gets the column metadata before
                            ' LoadDataFromDataReader consumes the reader.
                            Dim table = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result.OutputLog, getDataTypes:=True, removeRowsMax:=True, changeColumnName:=True)
                            parameters.TableMetaData = DataLoadHelper.GetTableMetaData(table)
                            dataLoader.InitializeDataLoad(parameters)

                            ' The command is passed along with the reader, and both stay open
                            ' until this call returns.
                            dataLoader.LoadDataFromDataReader(reader, cmd)
                        End Using
                    End Using
                End Using
            End Function)
    End Sub

    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return MySqlHelper.GetDatabases(pDataLoadInfo)
        Catch ex As MySqlException
            ' Driver errors pass through unlogged. Only unexpected exceptions are logged with the
            ' session key.
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
            Throw
        End Try
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            MySqlHelper.TestConnection(pDataLoadInfo)
        Catch ex As MySqlException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw
        End Try
    End Sub

    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        ' The row limit falls back to 200 when MaxRows is unset. For example, MaxRows Nothing
        ' gives 200 and MaxRows 50 gives 50.
        Return MySqlHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return MySqlHelper.GetTables(pDataLoadInfo)
        Catch ex As MySqlException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return MySqlHelper.GetTableColumns(pDataLoadInfo)
        Catch ex As MySqlException
            Throw
        Catch ex As Exception
            ' The logged message is the only thing that differs from the other wrappers; the
            ' control flow is the same.
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw
        End Try
    End Function
End Module
End Namespace
