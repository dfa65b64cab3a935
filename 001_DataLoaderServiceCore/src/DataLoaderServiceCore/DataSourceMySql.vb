' Loads the result of a MySQL query into the loader's target table, and offers the connection,
' preview and browsing calls a caller needs before a load. DoDataLoad opens the connection and
' runs the configured query. It derives table metadata from the reader and passes it to
' InitializeDataLoad, then streams numbered rows in batches to DataHelper.SendData on a
' ThreadedDataLoading sized by DataLoadParallelism. It waits for those sends before returning the
' loaded row count. The other methods delegate to [Global].MySqlHelper.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports DataLoaderServiceCore
Imports DataLoaderServiceCore.Logging.Server
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Odbc
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq
Imports MySqlConnector
Imports [Global].Enums
Imports [Global]

Namespace DataLoaderServiceCore
Public Module DataSourceMySql

	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim dataldParams As New InitializeDataLoadParameters
			Dim toInsert As List(Of Object) = Nothing
			Dim dataThread As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism)
			Using mySqlConnection As MySqlConnection = [Global].MySqlHelper.GetConnection(dataLoader.DataLoadInfo)
				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True)
				[Global].MySqlHelper.OpenAndSetConnection(mySqlConnection, dataLoader.DataLoadInfo)
				dataLoader.Result.OutputLog.Write("OK")
				' The version lookup is best effort: any failure is swallowed, DatabaseVersion
				' stays unset, and the load goes on.
				Try
					Using mysqlSysCmd As MySqlCommand = New MySqlCommand("SELECT VERSION()", mySqlConnection)
						dataldParams.DatabaseVersion = CStr(mysqlSysCmd.ExecuteScalar())
					End Using
				Catch ex As Exception

				End Try

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)
				Using mySqlCom As MySqlCommand = New MySqlCommand(dataLoader.DataLoadInfo.Query, mySqlConnection) With {.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)}
					Using reader As MySqlDataReader = mySqlCom.ExecuteReader()
						dataLoader.Result.OutputLog.Write("OK")
						' The DataTable built here serves only to derive the metadata that
						' InitializeDataLoad receives before the first batch is sent.
						Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result)
						dataldParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
						dataLoader.InitializeDataLoad(dataldParams)
						dataLoader.Result.OutputLog.NewLine("Copying...", True)

						Dim rowToInsert As Long = 1

						While reader.Read()
							' VB array bounds are inclusive, so r has FieldCount + 1 slots. Slot 0
							' holds a 1-based running row number and the columns follow; with
							' three columns, the first row gives r(0)=1 and r(1..3) holds its
							' values.
							Dim r(reader.FieldCount) As Object
							r(0) = rowToInsert
							rowToInsert += 1
							For i As Integer = 0 To reader.FieldCount - 1
								r(i + 1) = reader(i)
							Next
							If toInsert Is Nothing Then
								toInsert = New List(Of Object)()
							End If
							toInsert.Add(r)
							' A batch is sent only when the count exactly reaches UploadBatchSize,
							' so with a size of 0 or less every row waits for the final send after
							' the loop. The abort flag is checked only at these batch boundaries.
							If toInsert.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
								If dataLoader.MustAbort Then
									mySqlCom.Cancel()
									' A numeric message marks an error code, which the outer
									' handler rethrows unchanged.
									Throw New Exception(CStr(4))
								End If
								DataHelper.SendData(toInsert, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataThread)
								toInsert = Nothing
							End If
						End While
					End Using
				End Using
			End Using

			' Sends the last partial batch after the connection has closed; for example, 2,500
			' rows with a batch size of 1,000 leave 500 rows for this call.
			If toInsert IsNot Nothing Then
				DataHelper.SendData(toInsert, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataThread)
			End If
			dataThread.WaitUntilFinished()
			Return CInt(dataThread.RowsLoaded)
		Catch ex As Exception
			' Errors that already carry a numeric code, such as the abort above, pass through. Any
			' other error is reported as an initialization failure if DataLoadTable is still
			' Nothing, and otherwise as a failure in the copy loop.
			If IsNumeric(ex.Message) Then Throw

			dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)
			If dataLoader.DataLoadTable Is Nothing Then
				Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.MySQLDataLoadInitializationFailed), ex)
			Else
				Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.MySQLDataLoadLoopFailed), ex)
			End If
		End Try
	End Function

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return [Global].MySqlHelper.GetDatabases(pDataLoadInfo)
		Catch mEx As MySqlException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the databases.", ex)
		End Try
	End Function


	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			[Global].MySqlHelper.TestConnection(pDataLoadInfo)
		Catch mEx As MySqlException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try

	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		' A null MaxRows falls back to PREVIEW_ROW_COUNT, and no exception is caught here.
		Return [Global].MySqlHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return [Global].MySqlHelper.GetTables(pDataLoadInfo)
		Catch mEx As MySqlException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Return [Global].MySqlHelper.GetTableColumns(pDataLoadInfo)
		Catch mEx As MySqlException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
	End Function
End Module
End Namespace
