' Loads the results of a directory search through System.DirectoryServices into the loader in
' numbered batches, and offers connection testing and a capped preview. CreateLdapDirectoryEntry
' builds the entry that each of the public methods searches from, using the configured credentials
' and server path. DoDataLoad reads the whole search result into a DataTable before it derives the
' metadata and calls InitializeDataLoad. It then walks the rows, sends each full batch through
' SendData on a shared ThreadedDataLoading, and waits for that to finish before returning the row
' count.
Imports System.DirectoryServices
Imports DataLoaderServiceCore

Namespace DataLoaderServiceCore
Public Module DataSourceLDAP

	Public Function DoDataLoad(dataLoader As DataLoader) As Integer

		Try
			Dim initializeDataLoadParameters As New InitializeDataLoadParameters
			Dim rowsBatch As List(Of Object) = Nothing

			Dim threadedDataLoading As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism, False)

			dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True)
			Using directoryEntry = CreateLdapDirectoryEntry(dataLoader.DataLoadInfo)
				dataLoader.Result.OutputLog.Write("OK")

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)
				Using directorySearcher As New DirectorySearcher(directoryEntry)
					' The filter and the column list are applied only when set; otherwise the
					' searcher's defaults apply. Columns are split on single spaces, so each space
					' starts a new property name.
					If Not String.IsNullOrEmpty(dataLoader.DataLoadInfo.LDAPFilter) Then
						directorySearcher.Filter = dataLoader.DataLoadInfo.LDAPFilter
					End If

					If Not String.IsNullOrEmpty(dataLoader.DataLoadInfo.LDAPColumns) Then
						For Each LDAPColumn In dataLoader.DataLoadInfo.LDAPColumns.Split(" "c)
							directorySearcher.PropertiesToLoad.Add(LDAPColumn)
						Next
					End If

					Dim dt As DataTable
					' All results are held in memory here, so no rows are sent before the search
					' completes.
					Using searchResults As SearchResultCollection = directorySearcher.FindAll
						dt = ToDataTable(searchResults)
					End Using
					dataLoader.Result.OutputLog.Write("OK")
					initializeDataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
					dataLoader.InitializeDataLoad(initializeDataLoadParameters)

					dataLoader.Result.OutputLog.NewLine("Copying...", True)
					Dim i As Long = 1
					For Each row As DataRow In dt.Rows
						' The array has one slot more than the row has fields: slot 0 gets the
						' 1-based row number, and CopyTo shifts the fields to start at slot 1.
						Dim values = New Object(row.ItemArray.Count) {}
						values(0) = i
						i += 1
						row.ItemArray.CopyTo(values, 1)
						If rowsBatch Is Nothing Then rowsBatch = New List(Of Object)
						rowsBatch.Add(values)

						If rowsBatch.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
							' Abort is checked only when a batch is full; the last partial batch
							' after the loop is sent without this check.
							If dataLoader.MustAbort() Then
								Throw New Exception(Enums.ErrorCodes.TaskAborted)
							End If

							SendData(rowsBatch, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
							rowsBatch = Nothing
						End If
					Next
				End Using
			End Using

			If rowsBatch IsNot Nothing Then
				SendData(rowsBatch, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, threadedDataLoading)
			End If

			threadedDataLoading.WaitUntilFinished()

			Return threadedDataLoading.RowsLoaded

		Catch ex As Exception
			If IsNumeric(ex.Message) Then
				Throw
			End If

			dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)

			If dataLoader.DataLoadTable Is Nothing Then
				Throw New Exception(Enums.ErrorCodes.DataLoader.LDAPDataLoadInitializationFailed, ex)
			End If

			Throw New Exception(Enums.ErrorCodes.DataLoader.LDAPDataLoadLoopFailed, ex)
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)

		Using directoryEntry = CreateLdapDirectoryEntry(pDataLoadInfo)
			Using directorySearcher As New DirectorySearcher(directoryEntry)
				' FindOne forces a bind and a search, so bad credentials or an unreachable server
				' surface as exceptions, which propagate unwrapped.
				directorySearcher.FindOne()
			End Using
		End Using
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo) As DataTable

		Dim dataTable As DataTable = Nothing
		Using directoryEntry = CreateLdapDirectoryEntry(pDataLoadInfo)
			Dim directorySearcher As New DirectorySearcher(directoryEntry) With {
				.SizeLimit = If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT)}
			Using directorySearcher
				If Not String.IsNullOrEmpty(pDataLoadInfo.LDAPFilter) Then
					directorySearcher.Filter = pDataLoadInfo.LDAPFilter
				End If

				If Not String.IsNullOrEmpty(pDataLoadInfo.LDAPColumns) Then
					For Each LDAPColumn In pDataLoadInfo.LDAPColumns.Split(" "c)
						directorySearcher.PropertiesToLoad.Add(LDAPColumn)
					Next
				End If

				Using searchResults As SearchResultCollection = directorySearcher.FindAll
					dataTable = ToDataTable(searchResults)
				End Using
			End Using
		End Using

		Return dataTable
	End Function

	Public Function CreateLdapDirectoryEntry(pDataLoadInfo As DataLoadInfo) As DirectoryEntry
		Dim directoryEntry As New DirectoryEntry With {
				.AuthenticationType = AuthenticationTypes.Secure}

		' With Windows authentication no username or password is set, so the entry binds with the
		' process's own identity.
		If Not pDataLoadInfo.AuthIsWindows Then
			directoryEntry.Username = pDataLoadInfo.AuthUser
			directoryEntry.Password = pDataLoadInfo.AuthPassword
		End If

		If Not String.IsNullOrEmpty(pDataLoadInfo.Server) Then
			If pDataLoadInfo.Server.StartsWith("ldap://", StringComparison.CurrentCultureIgnoreCase) Then
				pDataLoadInfo.Server = pDataLoadInfo.Server.Substring(7)
			End If

			directoryEntry.Path = "LDAP://" & pDataLoadInfo.Server
		End If

		Return directoryEntry
	End Function

End Module
End Namespace
