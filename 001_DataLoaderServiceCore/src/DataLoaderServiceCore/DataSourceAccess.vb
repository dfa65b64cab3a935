' Reads data through an OLE DB connection for a DataLoader, and helps set that load up. DoDataLoad
' streams query results row by row into batches for SendData. It must call InitializeDataLoad with
' the result's column metadata before the first batch is sent, and it waits on its
' ThreadedDataLoading tracker before reporting the row count. The other functions each open a
' short-lived connection to test it, preview rows, or list tables and columns. Errors with a
' numeric message pass through as they are; other failures are logged and rethrown, either
' unchanged for OLE DB and file errors or wrapped in a coded or generic exception.
Imports System.Data.OleDb
Imports System.IO
Imports [Global]
Imports [Global].Enums

Namespace DataLoaderServiceCore
Public Module DataSourceAccess


	''' <summary>
	''' Returns the row count the tracker reports as loaded. Rows are copied into arrays and
	''' collected in a list until it reaches UploadBatchSize, and then the list is sent. With 250
	''' rows and a batch size of 100, two batches go out inside the loop and the last 50 rows go out
	''' after the reader closes.
	''' </summary>
	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters
			Dim dataToLoad As List(Of Object) = Nothing
			'Counters to check how many rows were actually loaded (only relevant if 
			'we are merging and reading from more than one database/schema.
			Dim dataLoadingProgress As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)

			Using lSourceConnection As New OleDbConnection(dataLoader.DataLoadInfo.GetConnectionString(False))
				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True, FormattingOptions.None, False, False)
				DataLoadHelper.TryOpenConnection(lSourceConnection)
				dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True, FormattingOptions.None, False, False)
				Using lSourceCommand As New OleDbCommand(dataLoader.DataLoadInfo.Query, lSourceConnection)
					lSourceCommand.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout

					Using lSourceDataReader As OleDbDataReader = lSourceCommand.ExecuteReader()
						dataLoader.Result.OutputLog.Write("OK", FormattingOptions.None)
						' Builds a DataTable from the open reader, with 0 as the row argument, to
						' derive column metadata. This must happen before InitializeDataLoad so
						' the loader knows the column layout before any batch reaches SendData.
						Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromReader(lSourceDataReader, 0, dataLoader.Result, True)
						initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dataTable)

						dataLoader.InitializeDataLoad(initializeDataLoadParameters)
						dataLoader.Result.OutputLog.NewLine("Copying...", True, FormattingOptions.None, False, False)
						Dim rowIndex As Long = 1

						While lSourceDataReader.Read
							' The array bound is FieldCount, so the array has FieldCount + 1
							' slots. A 3-column row yields 4 elements: element 0 is the running
							' row number starting at 1, and elements 1 to 3 hold the fields in
							' reader order.
							Dim lNewRow(lSourceDataReader.FieldCount) As Object
							lNewRow(0) = rowIndex
							rowIndex += 1

							For t As Integer = 0 To lSourceDataReader.FieldCount - 1
								lNewRow(t + 1) = lSourceDataReader(t)
							Next

							' The list is recreated only after a send, so if it is Nothing after
							' the loop, every row has already been sent.
							If dataToLoad Is Nothing Then dataToLoad = New List(Of Object)
							dataToLoad.Add(lNewRow)

							' Abort is checked only at batch boundaries, so a cancel request can
							' wait for up to one full batch of reads. If UploadBatchSize is 0, the
							' count (at least 1 here) never matches, and every row waits for the
							' final send.
							If dataToLoad.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
								If dataLoader.MustAbort Then
									lSourceCommand.Cancel()
									' The message is numeric, so the handler below rethrows it
									' unchanged instead of wrapping it.
									Throw New Exception(4 & "")
								End If
								SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
								dataToLoad = Nothing
							End If
						End While
					End Using
				End Using
			End Using

			If dataToLoad IsNot Nothing Then
				SendData(dataToLoad, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataLoadingProgress)
			End If
			' RowsLoaded is read only after WaitUntilFinished returns, so the count covers every
			' batch passed to SendData, including the final partial one.
			dataLoadingProgress.WaitUntilFinished()
			Return dataLoadingProgress.RowsLoaded

		Catch ex As Exception
			' A numeric message is treated as an error code already chosen and is passed on
			' untouched. Anything else becomes an initialization failure if no load table exists
			' yet, or a loop failure once one does.
			If IsNumeric(ex.Message) Then
				Throw
			Else
				dataLoader.Result.OutputLog.NewLine("Error in loading process.", True, FormattingOptions.None, False, False)
				If dataLoader.DataLoadTable Is Nothing Then
					Throw New Exception(Enums.ErrorCodes.DataLoader.AccessDataLoadInitializationFailed, ex)
				Else
					Throw New Exception(Enums.ErrorCodes.DataLoader.AccessDataLoadLoopFailed, ex)
				End If
			End If
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			'Connection strings that reference to a file are absolute.  Since we don't automatically upload
			'a file when the user updates his credentials, we need to make sure we have enough permissions to
			'access this file.
			Using toTest As New OleDbConnection(pDataLoadInfo.GetConnectionString(False))
				DataLoadHelper.TryOpenConnection(toTest)
				toTest.Close()
			End Using
		Catch ex As FileNotFoundException
			' File-missing and OLE DB errors reach the caller as they are, with no log entry; only
			' unexpected errors are logged before being rethrown.
			Throw
		Catch ex As OleDbException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, LogSeverity.Error, "TestConnection")
			Throw
		End Try
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		'We query only the first 200 rows
		Dim toReturn As DataTable
		Using lSourceConnection As New OleDbConnection(pDataLoadInfo.GetConnectionString(False))
			Using lSourceCommand As New OleDbCommand(pDataLoadInfo.Query, lSourceConnection)
				lSourceCommand.CommandTimeout = pDataLoadInfo.CommandTimeout
				DataLoadHelper.TryOpenConnection(lSourceConnection)
				' MaxRows, when set, overrides the default preview row limit. Errors here are
				' neither logged nor wrapped.
				toReturn = DataLoadHelper.GetDataTableFromCommand(lSourceCommand, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult, True, True)
			End Using
		End Using
		Return toReturn
	End Function


	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Dim toReturn As New List(Of String)

		Try
			Using conn As New OleDb.OleDbConnection(pDataLoadInfo.GetConnectionString(False))
				DataLoadHelper.TryOpenConnection(conn)
				Dim schema As DataTable = conn.GetSchema("Tables")
				For Each row As DataRow In schema.Rows
					' Column index 2 of the OLE DB Tables schema collection is TABLE_NAME. No
					' filter on table type is applied, so every row of the collection is added.
					toReturn.Add(row(2))
				Next
			End Using
		Catch ex As OleDbException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, LogSeverity.Error, "GetTables")
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
		Return toReturn
	End Function


	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Dim toReturn As New List(Of DataTableColumnInfo)

		Try
			Using conn As New OleDb.OleDbConnection(pDataLoadInfo.GetConnectionString(False))
				' The table name passes through ToSafeIdentifier before it is joined into the SQL
				' text. Only the column structure of the result is used below.
				Using cmd As New OleDbCommand("SELECT * FROM " & ToSafeIdentifier(pDataLoadInfo.Table), conn)
					cmd.CommandTimeout = pDataLoadInfo.CommandTimeout
					DataLoadHelper.TryOpenConnection(conn)
					Dim dt As DataTable = DataLoadHelper.GetDataTableFromCommand(cmd, 0, Nothing, False, False)
					Dim dtColumns As New List(Of DataTableColumnInfo)
					For Each dc As DataColumn In dt.Columns
						' IsPrimaryKey is True only when the UniqueKey extended property is the
						' Boolean True; a missing or Nothing property gives False.
						dtColumns.Add(New DataTableColumnInfo() With {.ColumnName = dc.ColumnName, .InternalType = dc.GetInternalType.ToString, .IsPrimaryKey = True.Equals(dc.ExtendedProperties("UniqueKey"))})
					Next
					Return dtColumns
				End Using
			End Using
		Catch ex As OleDb.OleDbException
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, LogSeverity.Error, "GetTableColumns")
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
	End Function


End Module
End Namespace
