' Loads and inspects data from a PostgreSQL-protocol source through Npgsql. The bulk load runs
' entirely inside a callback given to PostgreSqlHelper.ExecuteAction, which supplies a server and
' port. Rows are batched inside the callback. The batch list and the metadata parameters live
' outside it, so the last partial batch can be sent after the callback returns. The other
' functions delegate to AmazonRedshiftHelper and only adjust errors: Npgsql exceptions pass
' through, and others are logged and wrapped in a generic message, except preview, which adds no
' handling.
Imports Npgsql
Imports System.Data.OleDb
Imports Devart.Data.Oracle
Imports DataLoaderServiceCore
Imports System.Data.CData.ApacheHive
Imports System.Data.CData.MongoDB
Imports System.Data.Odbc
Imports System.Net.Configuration
Imports [Global]
Imports [Global].Enums

Namespace DataLoaderServiceCore
Public Module DataSourceAmazonRedShift
	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters
			Dim dataToLoad As List(Of Object) = Nothing

			'Counters to check how many rows were actually loaded (only relevant if 
			'we are merging and reading from more than one database/schema.
			Dim dataLoadingProgress As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)
			' The lambda captures dataToLoad and initializeDataLoadParameters from the enclosing
			' function. Rows still in the list when the callback returns are therefore visible to
			' the send that follows it.
			PostgreSqlHelper.ExecuteAction(dataLoader.DataLoadInfo, Function(server, boundPort)
																		Using lSourceConnection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoader.DataLoadInfo, server, boundPort, False, True)
																			Try
																				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True, FormattingOptions.None, False, False)
																				DataLoadHelper.TryOpenConnection(lSourceConnection)
																				dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)

																				' The version lookup is best effort: any failure is
																				' swallowed, DatabaseVersion stays unset, and the
																				' load continues.
																				Try
																					Using versionCmd As New NpgsqlCommand("SELECT VERSION()", lSourceConnection)
																						initializeDataLoadParameters.DatabaseVersion = versionCmd.ExecuteScalar()
																					End Using
																				Catch versionException As Exception
																				End Try

																				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True, FormattingOptions.None, False, False)

																				Using lSourceCommand As NpgsqlCommand = lSourceConnection.CreateCommand()
																					lSourceCommand.CommandText = dataLoader.DataLoadInfo.Query
																					lSourceCommand.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout
																					' The reader is opened, metadata is derived from it,
																					' and InitializeDataLoad is called, all before the
																					' first Read. This way the loader is prepared before
																					' any batch is sent.
																					Using lSourceDataReader As NpgsqlDataReader = lSourceCommand.ExecuteReader(CommandBehavior.Default)
																						dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)
																						Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromReader(lSourceDataReader, 0, dataLoader.Result, True)
																						initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dataTable)

																						dataLoader.InitializeDataLoad(initializeDataLoadParameters)
																						dataLoader.Result.OutputLog.NewLine("Copying...", True, FormattingOptions.None, False, False)

																						Dim rowIndex As Long = 1
																						While lSourceDataReader.Read
																							' The array has FieldCount + 1 slots: slot 0 carries
																							' a row number starting at 1, and slots 1 to
																							' FieldCount hold the field values in reader order.
																							Dim lNewRow(lSourceDataReader.FieldCount) As Object
																							lNewRow(0) = rowIndex
																							rowIndex += 1

																							For t As Integer = 0 To lSourceDataReader.FieldCount - 1
																								lNewRow(t + 1) = lSourceDataReader(t)
																							Next

																							If dataToLoad Is Nothing Then dataToLoad = New List(Of Object)
																							dataToLoad.Add(lNewRow)

																							' A batch is sent when exactly UploadBatchSize rows
																							' are queued, and abort is checked only then. With a
																							' size of 500, up to 500 rows are read between
																							' checks.
																							If dataToLoad.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
																								If dataLoader.MustAbort Then
																									lSourceCommand.Cancel()
																									' The error-code enum converts to a numeric message,
																									' which the catch below rethrows as it is, so the
																									' abort reaches the caller unwrapped.
																									Throw New Exception(Enums.ErrorCodes.TaskAborted)
																								End If
																								SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
																								dataToLoad = Nothing
																							End If
																						End While
																					End Using
																				End Using
																			Finally
																				' This runs even when the callback throws, closing
																				' the connection before the Using block disposes it.
																				lSourceConnection.Close()
																			End Try
																		End Using
																	End Function)
			If dataToLoad IsNot Nothing Then
				SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
			End If
			' The row count is read after WaitUntilFinished, so it covers every batch passed to
			' SendData, including the final partial one.
			dataLoadingProgress.WaitUntilFinished()
			Return dataLoadingProgress.RowsLoaded

		Catch ex As Exception
			If IsNumeric(ex.Message) Then
				Throw
			Else
				dataLoader.Result.OutputLog.NewLine("Error in loading process.", True, FormattingOptions.None, False, False)
				' A DataLoadTable of Nothing marks a failure before loading began
				' (initialization); otherwise the failure happened during the copy loop.
				If dataLoader.DataLoadTable Is Nothing Then
					Throw New Exception(Enums.ErrorCodes.DataLoader.AmazonRedshiftDataLoadInitializationFailed, ex)
				Else
					Throw New Exception(Enums.ErrorCodes.DataLoader.AmazonRedshifteDataLoadLoopFailed, ex)
				End If
			End If
		End Try
	End Function

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return AmazonRedshiftHelper.GetDatabases(pDataLoadInfo)

		Catch ex As NpgsqlException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex, LogSeverity.Error, "GetDatabases")
			Throw New Exception("An unknown error occurred while listing the databases.", ex)
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			AmazonRedshiftHelper.TestConnection(pDataLoadInfo)
		Catch ex As NpgsqlException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, LogSeverity.Error, "TestConnection")
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		' There is no error handling here, so failures reach the caller without a log entry.
		' MaxRows, when set, replaces the default preview size.
		Return AmazonRedshiftHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return AmazonRedshiftHelper.GetTables(pDataLoadInfo)
		Catch ex As NpgsqlException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, LogSeverity.Error, "GetTables")
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Return AmazonRedshiftHelper.GetTableColumns(pDataLoadInfo)
		Catch ex As NpgsqlException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, LogSeverity.Error, "GetTableColumns")
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
	End Function

End Module
End Namespace
