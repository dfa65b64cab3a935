Imports System.Data.Common
Imports Cassandra
Imports Cassandra.Data

Public Module CassandraHelper

#Region " Public Methods "

	''' <summary>
	''' Gets the current data sources
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <returns></returns>
	''' <exception cref="Exception"></exception>
	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Using lConnection As Cluster = GetClusterConnection(pDataLoadInfo)
				Return lConnection.Metadata.GetKeyspaces().ToList()
			End Using
		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Gets the array of tables.
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <returns></returns>
	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Try
			Using lConnection As Cluster = GetClusterConnection(pDataLoadInfo)
				Return lConnection.Metadata.GetTables(pDataLoadInfo.Database).ToList()
			End Using
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			Throw
		End Try
	End Function

	''' <summary>
	''' Gets the array of columns for a table or view
	''' </summary>
	''' <param name="dataLoadInfo">The data load information.</param>
	''' <returns></returns>
	Public Function GetTableColumns(dataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Try
			Using lConnection As CqlConnection = GetConnection(dataLoadInfo)
				Using lCommand As New CqlCommand With {.CommandTimeout = dataLoadInfo.CommandTimeout, .Connection = lConnection}
					lCommand.CommandText = $"SELECT * FROM {dataLoadInfo.Table} LIMIT 1"
					DataLoadHelper.TryOpenConnection(lConnection)
					Dim lSchemaTable As DataTable = DataLoadHelper.GetDataTableFromCommand(lCommand, 0, Nothing, False, False)
					Dim lColumns As New List(Of DataTableColumnInfo)
					For Each lColumn As DataColumn In lSchemaTable.Columns
						lColumns.Add(New DataTableColumnInfo With {
							.ColumnName = lColumn.ColumnName,
							.InternalType = lColumn.GetInternalType().ToString(),
							.IsPrimaryKey = True.Equals(lColumn.ExtendedProperties("UniqueKey"))
						})
					Next
					Return lColumns
				End Using
			End Using
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			Throw
		End Try
	End Function

	''' <summary>
	''' Tests the specified connection.
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <exception cref="Exception"></exception>
	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			Using lConnection As Cluster = GetClusterConnection(pDataLoadInfo)
				lConnection.Metadata.GetTables(pDataLoadInfo.Database).ToList()
			End Using
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			Throw
		End Try
	End Sub

	''' <summary>
	''' Gets the data table
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <param name="pRowCount">The row count (0 if all rows must be downloaded).</param>
	''' <returns>The data table results.</returns>
	''' <exception cref="Exception"></exception>
	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Try
			Using lConnection As CqlConnection = GetConnection(pDataLoadInfo)
				Using lCommand As New CqlCommand With {.CommandTimeout = pDataLoadInfo.CommandTimeout, .Connection = lConnection}
					lCommand.CommandText = pDataLoadInfo.Query
					DataLoadHelper.TryOpenConnection(lConnection)
					Using lReader As DbDataReader = lCommand.ExecuteReader()
						' Get column schema of reader and build data table
						Dim lTable As DataTable = DataLoadHelper.GetDataTableFromReader(lReader, 0, pResult, True)
						' Update the DataTable schema as needed
						For lFieldIndex As Integer = 0 To lReader.FieldCount - 1
							If lReader.GetFieldType(lFieldIndex) Is GetType(LocalDate) Then
								lTable.Columns(lFieldIndex).SetInternalType(InternalType.DateTimeOffset)
							ElseIf lReader.GetFieldType(lFieldIndex) Is GetType(LocalTime) Then
								lTable.Columns(lFieldIndex).SetInternalType(InternalType.Time)
							End If
						Next
						If pDataLoadInfo.MaxRows.HasValue Then
							' Read data into  data table
							If pDataLoadInfo.MaxRows > 0 Then
								While lReader.Read()
									Dim lRow As DataRow = lTable.NewRow()
									For lFieldIndex As Integer = 0 To lReader.FieldCount - 1
										If Not lReader.IsDBNull(lFieldIndex) Then
											If lReader.GetFieldType(lFieldIndex) Is GetType(LocalDate) Then
												lRow(lTable.Columns(lFieldIndex).ColumnName) = CType(lReader(lFieldIndex), LocalDate).ToDateTimeOffset()
											ElseIf lReader.GetFieldType(lFieldIndex) Is GetType(LocalTime) Then
												Dim lLocalTime As LocalTime = CType(lReader(lFieldIndex), LocalTime)
												lRow(lTable.Columns(lFieldIndex).ColumnName) = TimeSpan.FromTicks(lLocalTime.TotalNanoseconds \ 100)
											Else
												lRow(lTable.Columns(lFieldIndex).ColumnName) = lReader(lFieldIndex)
											End If
										End If
									Next
									lTable.Rows.Add(lRow)
									If lTable.Rows.Count >= pDataLoadInfo.MaxRows Then
										Exit While
									End If
								End While
							End If
						End If
						Return lTable
					End Using
				End Using
			End Using
		Catch ex As AuthenticationException
			Throw
		Catch ex As DriverException
			Throw
		End Try
	End Function

	''' <summary>
	''' Gets the connection.
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <returns></returns>
	Public Function GetConnection(pDataLoadInfo As DataLoadInfo) As CqlConnection
		Dim lBuilder As New CassandraConnectionStringBuilder() With {.ContactPoints = New String() {pDataLoadInfo.Server}, .Username = pDataLoadInfo.AuthUser, .Password = pDataLoadInfo.AuthPassword, .Port = pDataLoadInfo.Port, .DefaultKeyspace = pDataLoadInfo.Database}
		' Build connection object
		Return New CqlConnection(lBuilder.ToString())
	End Function

	''' <summary>
	''' Gets the cluster connection.
	''' </summary>
	''' <param name="pDataLoadInfo">The data load information.</param>
	''' <returns></returns>
	Public Function GetClusterConnection(pDataLoadInfo As DataLoadInfo) As Cluster
		Dim lConnection As String = GetConnection(pDataLoadInfo).ConnectionString
		' Build connection object
		Return Cluster.Builder().WithConnectionString(lConnection).Build()
	End Function
#End Region

End Module
