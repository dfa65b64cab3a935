' Streams the rows of a CQL query into the loader in numbered batches, and offers connection
' testing, preview and table and column listing through CassandraHelper. DoDataLoad opens the
' connection and reads the server version if it can. It then runs the query, derives table
' metadata from the reader's schema and calls InitializeDataLoad before reading the first row.
' Each row is converted, prefixed with a running row number and grouped into lists for SendData,
' which all share one ThreadedDataLoading, so the row count is read only after WaitUntilFinished.
Imports Cassandra
Imports DataLoaderServiceCore
Imports Cassandra.Data

Namespace DataLoaderServiceCore
Public Module DataSourceCassandra

	Public Function DoDataLoad(dataLoader As DataLoader) As Integer

		Try
			' Opciones de configuración de cargas
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters

			Dim rowsBatch As List(Of Object) = Nothing
			Dim threadedDataLoading As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)

			Using connection = CassandraHelper.GetConnection(dataLoader.DataLoadInfo)
				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True)
				DataLoadHelper.TryOpenConnection(connection)
				dataLoader.Result.OutputLog.Write("OK")

				Try
					' Any failure of the version query is ignored and leaves DatabaseVersion
					' unset, so the load goes on.
					Dim cmd = New CqlCommand With {
						.CommandText = "SELECT VERSION()",
						.Connection = connection
					}

					Using cmd
						initializeDataLoadParameters.DatabaseVersion = cmd.ExecuteScalar
					End Using
				Catch ex As Exception
				End Try

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)

				Dim command = New CqlCommand With {
					.CommandText = dataLoader.DataLoadInfo.Query,
					.Connection = connection,
					.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)
				}
				Using command
					Using reader = command.ExecuteReader
						dataLoader.Result.OutputLog.Write("OK")

						Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result)
						' Ajustar algunos tipos no soportados
						Dim i As Long
						' Cassandra date and time columns are re-marked before GetTableMetaData
						' reads the table, so the metadata matches the DateTimeOffset and TimeSpan
						' values produced in the row loop below.
						For k = 0 To reader.FieldCount - 1
							If reader.GetFieldType(k) Is GetType(LocalDate) Then
								dt.Columns(k).SetInternalType(InternalType.DateTimeOffset)
							ElseIf reader.GetFieldType(k) Is GetType(LocalTime) Then
								dt.Columns(k).SetInternalType(InternalType.Time)
							End If
						Next

						' Complete initialization parameters
						initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
						dataLoader.InitializeDataLoad(initializeDataLoadParameters)

						dataLoader.Result.OutputLog.NewLine("Copying...", True)
						i = 1
						While reader.Read
							' VB array bounds are inclusive, so this array has FieldCount + 1
							' slots: slot 0 holds the 1-based row number and field j goes to slot
							' j + 1, and null fields stay Nothing; with 3 fields the slots are 0
							' to 3.
							Dim values = New Object(reader.FieldCount) {}
							values(0) = i
							i += 1

							For j = 0 To reader.FieldCount - 1
								If Not reader.IsDBNull(j) Then
									If reader.GetFieldType(j) Is GetType(LocalDate) Then
										values(j + 1) = reader(j).ToDateTimeOffset
									ElseIf reader.GetFieldType(j) Is GetType(LocalTime) Then
										Dim _localTime = CType(reader(j), LocalTime)
										' Nanoseconds divided by 1,000,000 give milliseconds:
										' 01:30:00 is 5,400,000,000,000 ns, which gives 5,400,000
										' ms and a TimeSpan of 01:30:00.
										values(j + 1) = TimeSpan.FromMilliseconds(_localTime.TotalNanoseconds / 1000000)
									Else
										values(j + 1) = reader(j)
									End If
								End If
							Next

							If rowsBatch Is Nothing Then rowsBatch = New List(Of Object)
							rowsBatch.Add(values)

							' With a batch size of 1000 and 2500 rows, two full batches are sent
							' here and the last 500 after the loop; a size the count never equals
							' sends every row at the end.
							If rowsBatch.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

								' Abort is checked only when a batch is full, and the running
								' command is cancelled before the error code is thrown.
								If dataLoader.MustAbort() Then
									command.Cancel()
									Throw New Exception(Enums.ErrorCodes.TaskAborted)
								End If

								SendData(rowsBatch, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
								rowsBatch = Nothing
							End If
						End While
					End Using
				End Using
			End Using

			If rowsBatch IsNot Nothing Then
				SendData(rowsBatch, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
			End If

			' Batches may still be loading in parallel, so RowsLoaded is read only after all of
			' them have finished.
			threadedDataLoading.WaitUntilFinished()

			Return threadedDataLoading.RowsLoaded

		Catch ex As Exception
			' Si el error ya esta controlado, continue, sino, informar del error interno del DST
			If IsNumeric(ex.Message) Then
				Throw
			End If

			dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)

			If dataLoader.DataLoadTable Is Nothing Then
				Throw New Exception(Enums.ErrorCodes.DataLoader.CassandraDataLoadInitializationFailed, ex)
			End If

			Throw New Exception(Enums.ErrorCodes.DataLoader.CassandraDataLoadLoopFailed, ex)
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		' Authentication and driver errors are rethrown as they are; any other error is logged
		' with the session key and wrapped in a generic message, as in GetTables and
		' GetTableColumns.
		Try
			CassandraHelper.TestConnection(pDataLoadInfo)
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			' Warning already logged
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		' When MaxRows is Nothing the preview falls back to PREVIEW_ROW_COUNT rows.
		Return CassandraHelper.GetDataTable(pDataLoadInfo, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult)
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Return CassandraHelper.GetTables(pDataLoadInfo)
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			' Warning already logged
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Return CassandraHelper.GetTableColumns(pDataLoadInfo)
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			' Warning already logged
			Throw
		Catch ex As Exception
			Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, Enums.LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
	End Function

End Module
End Namespace
