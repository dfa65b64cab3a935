' Loads and inspects data from an Apache Hive source through the CData ADO.NET provider. The bulk
' load opens one connection from ApacheHive1Helper and reads the server version on a best-effort
' basis. It then runs the query and streams each row into numbered batches sent through SendData,
' sending the leftover batch once the connection is disposed. The other functions delegate to
' ApacheHive1Helper: provider exceptions pass through, other errors are logged and wrapped, and
' preview errors are left unhandled.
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
Public Module DataSourceApacheHive1
	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters
			Dim dataToLoad As List(Of Object) = Nothing

			'Counters to check how many rows were actually loaded (only relevant if 
			'we are merging and reading from more than one database/schema.
			Dim dataLoadingProgress As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)

			Using lSourceConnection As ApacheHiveConnection = ApacheHive1Helper.GetConnection(dataLoader.DataLoadInfo, Nothing)
				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True, FormattingOptions.None, False, False)
				DataLoadHelper.TryOpenConnection(lSourceConnection)
				dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)

				' Any error from the version query is ignored, so the load goes on with
				' DatabaseVersion left unset.
				Try
					Using versionCmd As New ApacheHiveCommand("SELECT VERSION()", lSourceConnection)
						initializeDataLoadParameters.DatabaseVersion = versionCmd.ExecuteScalar()
					End Using
				Catch versionException As Exception
				End Try

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True, FormattingOptions.None, False, False)
				Using lSourceCommand As New ApacheHiveCommand(dataLoader.DataLoadInfo.Query, lSourceConnection)
					lSourceCommand.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout
					Using lSourceDataReader As ApacheHiveDataReader = lSourceCommand.ExecuteReader()
						dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)
						' Metadata is derived and InitializeDataLoad is called before the first
						' Read, so the loader has the column layout before any batch is sent.
						Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromReader(lSourceDataReader, 0, dataLoader.Result, True)
						initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dataTable)

						dataLoader.InitializeDataLoad(initializeDataLoadParameters)
						dataLoader.Result.OutputLog.NewLine("Copying...", True, FormattingOptions.None, False, False)

						Dim rowIndex As Long = 1
						While lSourceDataReader.Read
							' Slot 0 holds the 1-based row number; for a 5-column query, each
							' array has 6 elements.
							Dim lNewRow(lSourceDataReader.FieldCount) As Object
							lNewRow(0) = rowIndex
							rowIndex += 1

							For t As Integer = 0 To lSourceDataReader.FieldCount - 1
								lNewRow(t + 1) = lSourceDataReader(t)
							Next

							If dataToLoad Is Nothing Then dataToLoad = New List(Of Object)
							dataToLoad.Add(lNewRow)

							' Abort is checked only when a batch fills. If the flag is set, the
							' running command is cancelled and the TaskAborted code is thrown,
							' which the catch passes on unwrapped as a numeric message.
							If dataToLoad.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
								If dataLoader.MustAbort Then
									lSourceCommand.Cancel()
									Throw New Exception(Enums.ErrorCodes.TaskAborted)
								End If
								SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
								dataToLoad = Nothing
							End If
						End While
					End Using
				End Using
			End Using

			' Rows after the last full batch are sent here, once the reader and connection have
			' been disposed. For example, with 230 rows and a batch size of 100, the last 30 rows
			' go out here.
			If dataToLoad IsNot Nothing Then
				SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
			End If
			dataLoadingProgress.WaitUntilFinished()
			Return dataLoadingProgress.RowsLoaded
		Catch ex As Exception
			' Coded errors pass through. Otherwise the exception is wrapped as an initialization
			' failure while DataLoadTable is still Nothing, or as a loop failure after it is set.
			If IsNumeric(ex.Message) Then
				Throw
			Else
				dataLoader.Result.OutputLog.NewLine("Error in loading process.", True, FormattingOptions.None, False, False)
				If dataLoader.DataLoadTable Is Nothing Then
					Throw New Exception(Enums.ErrorCodes.DataLoader.ApacheHiveDataLoadInitializationFailed, ex)
				Else
					Throw New Exception(Enums.ErrorCodes.DataLoader.ApacheHiveDataLoadLoopFailed, ex)
				End If
			End If
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			ApacheHive1Helper.TestConnection(pDataLoadInfo)
		Catch ex As ApacheHiveException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, LogSeverity.Error, "TestConnection")
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		Return ApacheHive1Helper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return ApacheHive1Helper.GetTables(pDataLoadInfo)
		Catch ex As ApacheHiveException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, LogSeverity.Error, "GetTables")
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Return ApacheHive1Helper.GetTableColumns(pDataLoadInfo)
		Catch ex As ApacheHiveException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, LogSeverity.Error, "GetTableColumns")
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
	End Function


End Module
End Namespace
