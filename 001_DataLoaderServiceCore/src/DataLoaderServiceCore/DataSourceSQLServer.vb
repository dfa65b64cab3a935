' Runs a SQL Server data load: it opens a connection, reads the server version, executes the
' configured query and streams the rows in batches to DataHelper.SendData through one
' ThreadedDataLoading shared by all batches. InitializeDataLoad receives the table metadata before
' the first batch is sent, and WaitUntilFinished runs before RowsLoaded is read. The other
' functions list servers, databases, tables and columns, test a connection or preview data by
' delegating to SqlServerHelper.
Imports [Global].Enums
Imports System.Data.SqlClient

Namespace DataLoaderServiceCore
Public Module DataSourceSQLServer

  Public Function DoDataLoad(dataLoader As DataLoader) As Integer
    Try
      Dim initializeDataLoadParameters As New InitializeDataLoadParameters()
      Dim rows As List(Of Object) = Nothing
      Dim threadedDataLoading As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)
      Using sqlConnection As New SqlClient.SqlConnection(dataLoader.DataLoadInfo.GetConnectionString(False))

        dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True)

        DataLoadHelper.TryOpenConnection(sqlConnection)

        dataLoader.Result.OutputLog.Write("OK")


        Try
          Using sqlGetVersionCommand As New SqlClient.SqlCommand("SELECT SERVERPROPERTY('productversion')", sqlConnection)
            ' The version is fetched on a best-effort basis: if this query fails, DatabaseVersion
            ' is left unset and the load goes on.
            initializeDataLoadParameters.DatabaseVersion = sqlGetVersionCommand.ExecuteScalar()
          End Using

        Catch ex As Exception

        End Try

        dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)

        Using sqlCommand As New SqlCommand(dataLoader.DataLoadInfo.Query, sqlConnection)

          sqlCommand.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout

          Using sqlDataReader As SqlDataReader = sqlCommand.ExecuteReader()
            dataLoader.Result.OutputLog.Write("OK")

            ' The table is built from the open reader before the copy loop starts, and its
            ' metadata is what InitializeDataLoad receives.
            Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromReader(sqlDataReader, 0, dataLoader.Result, True)
            initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dataTable)

            dataLoader.InitializeDataLoad(initializeDataLoadParameters)

            dataLoader.Result.OutputLog.NewLine("Copying...", True)

            Dim record As Long = 1

            While sqlDataReader.Read()
              ' VB sizes arrays by upper bound, so with 3 columns the row has 4 slots: row(0)
              ' holds the 1-based record number and row(1) to row(3) hold the values.
              Dim row(sqlDataReader.FieldCount) As Object
              row(0) = record
              record += 1

              For i As Integer = 0 To sqlDataReader.FieldCount - 1
                row(i + 1) = sqlDataReader(i)
              Next
              If rows Is Nothing Then
                rows = New List(Of Object)
              End If
              rows.Add(row)

              ' With a batch size of 1000 and 2500 rows, two batches are sent here and the last
              ' 500 are sent after the loop. A size of zero or less never matches, so every row
              ' waits for that final send.
              If rows.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

                ' Abort is checked only at batch boundaries. Cancelling first stops the server
                ' from streaming the rest before the reader is disposed.
                If dataLoader.MustAbort() Then
                  sqlCommand.Cancel()
                  Throw New Exception(CStr(4))
                End If

                DataHelper.SendData(rows, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)

                rows = Nothing
              End If
            End While
          End Using
        End Using
      End Using

      ' Sends the last partial batch after the connection has closed, and sends nothing if no rows
      ' remain.
      If rows IsNot Nothing Then
        DataHelper.SendData(rows, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
      End If

      threadedDataLoading.WaitUntilFinished()

      Return threadedDataLoading.RowsLoaded

    Catch ex As Exception

      ' A numeric message is already an error code, such as the abort above, so it is rethrown
      ' instead of being wrapped again.
      If IsNumeric(ex.Message) Then

        Throw

      End If

      dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)

      ' If DataLoadTable is still Nothing, the failure counts as initialization rather than
      ' copying. The code becomes the message and the cause becomes the inner exception.
      If dataLoader.DataLoadTable Is Nothing Then

        Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.SQLServerDataLoadInitializationFailed), ex)

      End If

      Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.SQLServerDataLoadLoopFailed), ex)

    End Try
  End Function

  Public Function GetServers(pDataLoadInfo As DataLoadInfo) As List(Of String)
    Dim servers = New List(Of String)()

    Try
      ' Default instances have a DBNull InstanceName, so ServerName HOST gives HOST, or
      ' HOST\SQLEXPRESS when that instance name is present.
      Dim dataSources As DataTable = Sql.SqlDataSourceEnumerator.Instance.GetDataSources()

      For Each row As DataRow In dataSources.Rows
        Dim serverName As String = row("ServerName")

        If Not IsDBNull(row("InstanceName")) Then
          serverName = serverName & "\" & row("InstanceName")
        End If

        servers.Add(serverName)
      Next
    Catch ex As SqlClient.SqlException
      ' SqlException passes through without being logged, while other errors are logged as
      ' warnings and wrapped, as in the listing and test functions below.
      Throw
    Catch ex As Exception
      Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the servers.", ex, Enums.LogSeverity.Warning)
      Throw New Exception("An unknown error occurred while listing the servers.", ex)
    End Try

    Return servers
  End Function

  Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
    Try
      Return [Global].SqlServerHelper.GetDatabases(pDataLoadInfo)
    Catch ex As SqlClient.SqlException
      Throw
    Catch ex As Exception
      Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex, Enums.LogSeverity.Warning)
      Throw New Exception("An unknown error occurred while listing the databases.", ex)
    End Try
  End Function

  Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
    Try
      [Global].SqlServerHelper.TestConnection(pDataLoadInfo)
    Catch ex As SqlClient.SqlException
      Throw
    Catch ex As Exception
      Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, Enums.LogSeverity.Warning)
      Throw New Exception("An unknown error occurred while testing the connection.", ex)
    End Try
  End Sub

  Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
    ' MaxRows is nullable and falls back to PREVIEW_ROW_COUNT when it is Nothing. Errors here are
    ' neither logged nor wrapped.
    Return [Global].SqlServerHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
  End Function

  Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
    Try
      Return [Global].SqlServerHelper.GetTables(pDataLoadInfo)
    Catch ex As SqlClient.SqlException
      Throw
    Catch ex As Exception
      Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, Enums.LogSeverity.Warning)
      Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
    End Try
  End Function

  Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
    Try
      Return [Global].SqlServerHelper.GetTableColumns(pDataLoadInfo)
    Catch ex As SqlClient.SqlException
      Throw
    Catch ex As Exception
      Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, Enums.LogSeverity.Warning)
      Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
    End Try
  End Function

End Module
End Namespace
