' Connects the data loader to SQL Server. LoadData opens a connection, reads the server version,
' runs the configured query and hands its reader to the DataLoader, logging elapsed time after
' each step. The other public members wrap SqlServerHelper calls, or the SQL Server instance
' enumerator, to list servers, databases, tables and columns, test a connection and preview rows.
' Each routes a SqlException through HandleSSLException or rethrows it, and logs other errors
' before rethrowing them.
Imports Microsoft.Data.SqlClient

Namespace Dornetor.DataLoader
Public Module DataSourceSQLServer
    ''' <summary>
    ''' InitializeDataLoad must receive the version and table metadata before LoadDataFromDataReader
    ''' reads the rows. The connection, command and reader stay open through that call because the
    ''' nested Using blocks only dispose them once it returns.
    ''' </summary>
    Public Sub LoadData(dataLoader As DataLoader)
        dataLoader.Result.OutputLog.NewLine($"Connect to SQL Server database '{dataLoader.DataLoadInfo.Server}'",, True, False, True)
        Using conn As New SqlConnection(dataLoader.DataLoadInfo.GetConnectionString(False))
            conn.Open()
            dataLoader.Result.OutputLog.WriteElapsedTime(True, True)

            Dim initParams As New InitializeDataLoadParameters

            ' Any exception while reading the version is swallowed so the load still runs.
            ' DatabaseVersion then keeps its initial value, and the ?. operator leaves it Nothing
            ' when the query returns Nothing.
            Try
                Using cmd As New SqlCommand("SELECT SERVERPROPERTY('productversion')", conn)
                    initParams.DatabaseVersion = cmd.ExecuteScalar()?.ToString()
                End Using
            Catch ex As Exception
                ' If we cannot retrieve the version, leave it blank
            End Try

            dataLoader.Result.OutputLog.NewLine("Execute the query",, True, False, True)
            ' The timeout comes from DataLoadInfo rather than the SqlCommand default, so how long
            ' the user query may run is governed by that setting.
            Using cmd As New SqlCommand(dataLoader.DataLoadInfo.Query, conn) With {.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout}
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    dataLoader.Result.OutputLog.WriteElapsedTime(True, True)

                    Dim dt As DataTable = Nothing
                    ' The table built here from the open reader serves only to derive column
                    ' metadata for InitializeDataLoad. The same reader is then passed on to
                    ' LoadDataFromDataReader.
                    dt = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result.OutputLog, True, True, True, "sqlserver", True)
                    initParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
                    dataLoader.InitializeDataLoad(initParams)
                    dataLoader.LoadDataFromDataReader(reader, cmd)
                End Using
            End Using
        End Using
    End Sub

    Public Function GetServers(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Dim returnValue As List(Of String) = New List(Of String)

        Try
            Dim t As DataTable = Sql.SqlDataSourceEnumerator.Instance.GetDataSources
            For Each row As DataRow In t.Rows
                Dim server As String = row.Field(Of String)("ServerName")
                ' The enumerator returns DBNull for a default instance, so the entry is the bare
                ' server name. A named instance is appended after a backslash, e.g. ServerName
                ' DB01 with InstanceName SQLEXPRESS gives DB01\SQLEXPRESS.
                If Not IsDBNull(row("InstanceName")) Then
                    server = $"{server}\{row.Field(Of String)("InstanceName")}"
                End If
                returnValue.Add(server)
            Next
        Catch ex As SqlException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the servers.", ex, 3)
            Throw
        End Try

        Return returnValue
    End Function

    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return SqlServerHelper.GetDatabases(pDataLoadInfo)
        Catch ex As SqlException
            ' A SqlException passes through HandleSSLException before it is rethrown. GetTables,
            ' GetTableColumns, TestConnection and PreviewData follow the same pattern.
            SqlServerHelper.HandleSSLException(ex, pDataLoadInfo)
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex, 3)
            Throw
        End Try
    End Function

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            SqlServerHelper.TestConnection(pDataLoadInfo)
        Catch ex As SqlException
            SqlServerHelper.HandleSSLException(ex, pDataLoadInfo)
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, 3)
            Throw
        End Try
    End Sub

    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        Try
            ' When MaxRows has no value, the preview is capped at 200 rows. Unlike its neighbours,
            ' this method does not log non-SQL exceptions; they propagate directly.
            Return SqlServerHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
        Catch ex As SqlException
            SqlServerHelper.HandleSSLException(ex, pDataLoadInfo)
            Throw
        End Try
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return SqlServerHelper.GetTables(pDataLoadInfo)
        Catch ex As SqlException
            SqlServerHelper.HandleSSLException(ex, pDataLoadInfo)
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, 3)
            Throw
        End Try
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return SqlServerHelper.GetTableColumns(pDataLoadInfo)
        Catch ex As SqlException
            SqlServerHelper.HandleSSLException(ex, pDataLoadInfo)
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, 3)
            Throw
        End Try
    End Function

End Module
End Namespace
