' Connects to a MongoDB source through a provider that takes SQL text, and feeds query results
' into the DataLoader. LoadData opens one connection, tries to read a server version, runs the
' configured query, and builds table metadata from the open reader before passing that same reader
' on to load the rows. The other entry points delegate to MongoDBHelper. They rethrow provider
' exceptions unchanged, and log any other exception before rethrowing it.
Imports System.Data.CData.MongoDB

Namespace Dornetor.DataLoader
Public Module DataSourceMongoDB

    Public Sub LoadData(ByVal dataLoader As DataLoader)
        dataLoader.Result.OutputLog.NewLine($"Connect to MongoDB database '{dataLoader.DataLoadInfo.Server}'")

        Using cn = MongoDBHelper.GetConnection(dataLoader.DataLoadInfo)
            cn.Open()

            Dim initializeDataLoadParameters As New InitializeDataLoadParameters

            ' The version lookup is best effort: any failure is swallowed and DatabaseVersion
            ' stays unset, so the load still proceeds.
            Try
                Using cmd = New MongoDBCommand("SELECT VERSION()", cn)
                    initializeDataLoadParameters.DatabaseVersion = cmd.ExecuteScalar()?.ToString()
                End Using
            Catch ex As Exception
            End Try

            dataLoader.Result.OutputLog.NewLine("Execute the query")

            Using cmd = New MongoDBCommand(dataLoader.DataLoadInfo.Query, cn)
                cmd.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout

                Using dr = cmd.ExecuteReader
                    dataLoader.Result.OutputLog.WriteElapsedTime()
                    ' Order matters here: metadata comes from the open reader, and
                    ' InitializeDataLoad must run before LoadDataFromDataReader consumes that same
                    ' reader.
                    Dim table = DataLoadHelper.GetDataTableFromReader(dr, 0, dataLoader.Result.OutputLog)
                    initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(table)
                    dataLoader.InitializeDataLoad(initializeDataLoadParameters)
                    dataLoader.LoadDataFromDataReader(dr, cmd)
                End Using
            End Using
        End Using
    End Sub


    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            MongoDBHelper.TestConnection(pDataLoadInfo)
        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, 3)

            Throw
        End Try
    End Sub

    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        ' A missing MaxRows falls back to 200, so a preview without a limit asks the helper for
        ' 200 rows.
        Return MongoDBHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return MongoDBHelper.GetTables(pDataLoadInfo)
        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, 3)
            Throw
        End Try
    End Function


    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return MongoDBHelper.GetTableColumns(pDataLoadInfo)
        Catch ex As MongoDBException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, 3)
            Throw
        End Try
    End Function

End Module
End Namespace
