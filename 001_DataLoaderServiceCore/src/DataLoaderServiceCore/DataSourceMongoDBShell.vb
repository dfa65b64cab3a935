' Runs a shell script against MongoDB and loads each output value the callback receives as a row,
' numbered from 1, in batches. The callback collects outputs into rowsBatch and calls
' sendDataAction for each full batch. That closure initializes the load from the batch's outputs
' when needed, checks for abort and hands the batch to SendData on a shared ThreadedDataLoading.
' Connection testing and table and column listing go through MongoDBShellHelper.
Imports DataLoaderServiceCore

Namespace DataLoaderServiceCore
Public Module DataSourceMongoDBShell

	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters
			Dim rowsBatch As List(Of Object) = Nothing
			Dim i = CLng(1)

			Dim threadedDataLoading As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, True)

			' Obtener versión de la base de datos.
			Try
				' The version lookup is best effort; any failure leaves DatabaseVersion unset.
				initializeDataLoadParameters.DatabaseVersion = MongoDBShellHelper.ExecuteScript("db.version()", dataLoader.DataLoadInfo).Trim
			Catch ex As Exception
			End Try

			Dim sendDataAction As Action = Sub()
											   ' Initialization waits until rows exist because the
											   ' sample is built from them: the outputs {"a":1} and
											   ' {"a":2} become the sample [{"a":1},{"a":2}].
											   If dataLoader.DataLoadTable Is Nothing Then
												   initializeDataLoadParameters.Sample = $"[{String.Join(",", rowsBatch.Select(Function(row) row(1)))}]"
												   dataLoader.InitializeDataLoad(initializeDataLoadParameters)
											   End If

											   If dataLoader.MustAbort() Then
												   Throw New Exception(Enums.ErrorCodes.TaskAborted)
											   End If

											   ' The lambda captures the rowsBatch variable itself,
											   ' so it sends whichever list is current; the caller
											   ' then resets the variable so the next output starts
											   ' a new list.
											   SendData(rowsBatch, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
										   End Sub

			dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)
			MongoDBShellHelper.ExecuteScript(dataLoader.DataLoadInfo.Query, dataLoader.DataLoadInfo, Nothing, Function(Output)
																												   ' OK is written on the first output only. A script
																												   ' that produces no output never writes it, never
																												   ' initializes the load and sends nothing.
																												   If i = 1 Then
																													   dataLoader.Result.OutputLog.Write("OK")
																												   End If

																												   If rowsBatch Is Nothing Then rowsBatch = New List(Of Object)
																												   rowsBatch.Add({i, Output})
																												   i += 1

																												   If rowsBatch.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
																													   sendDataAction()
																													   rowsBatch = Nothing
																												   End If

																												   Return True
																											   End Function)

			If rowsBatch IsNot Nothing Then
				sendDataAction()
			End If

			threadedDataLoading.WaitUntilFinished()

			Return threadedDataLoading.RowsLoaded

		Catch ex As Exception
			If IsNumeric(ex.Message) Then
				Throw
			End If

			dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)

			If dataLoader.DataLoadTable Is Nothing Then
				Throw New Exception(Enums.ErrorCodes.DataLoader.MongoDBDataLoadInitializationFailed, ex)
			End If

			Throw New Exception(Enums.ErrorCodes.DataLoader.MongoDBDataLoadLoopFailed, ex)
		End Try

	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			MongoDBShellHelper.TestConnection(pDataLoadInfo)
		Catch ex As TalvoLioException
			' TalvoLioException is logged as a warning and rethrown as is; other errors are logged
			' as errors and wrapped.
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An error occurred while testing a connection.", ex, Enums.LogSeverity.Warning)
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try
	End Sub

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' TalvoLioException is rethrown without logging; other errors are logged and wrapped, as
		' in GetTableColumns.
		Try
			Return MongoDBShellHelper.GetTables(pDataLoadInfo)
		Catch ex As TalvoLioException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
	End Function


	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Return MongoDBShellHelper.GetTableColumns(pDataLoadInfo)
		Catch ex As TalvoLioException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the arrays from response.", ex)
		End Try
	End Function

End Module
End Namespace
