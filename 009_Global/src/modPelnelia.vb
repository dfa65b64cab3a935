Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Fields marked EmitDefaultValue:=False are left out of the serialized data contract while they
''' hold their default value (Nothing, 0 or False), so a consumer must treat a missing member as
''' that default.
''' </summary>
<DataContract> 
Public Class PelneliaTable
	<DataMember> Public Name As String
	<DataMember> Public Columns As New List(Of Column)
	<DataMember(EmitDefaultValue:=False)> Public Caption As String
	<DataMember(EmitDefaultValue:=False)> Public Count As Long
	<DataMember(EmitDefaultValue:=False)> Public Id As Integer
	<DataMember(EmitDefaultValue:=False)> Public TotalCount As Long?
	<DataMember(EmitDefaultValue:=False)> Public TotalNumberOfColumns As Integer
	''' <summary>
	''' Details is excluded from XML serialization but kept in the data contract; ToDataTable copies
	''' each of its entries into the resulting DataTable's ExtendedProperties.
	''' </summary>
	<XmlIgnore> <DataMember(EmitDefaultValue:=False)> Public Details As Dictionary(Of Object, Object)
	<DataMember(EmitDefaultValue:=False)> Public RowCountOriginal as Long
	<DataMember(EmitDefaultValue:=False)> Public RowCountProcessed as Long
	<DataMember> Public UnableToPreview as Boolean = false

	''' <summary>
	''' Convert a data table to a pelnelia table. 
	''' If you pass a DataTable with the ExtendedProperties "unabletopreview",
	''' "rowcountoriginal" or "rowcountprocessed", their values are copied to this table.
	''' </summary>
	Public Shared Function FromDataTable(pDataTable As DataTable, Optional pRemoveDornetorId As Boolean = False, Optional pLimitNumberOfColumns As Boolean = False) As PelneliaTable
		' Rows are read through DefaultView, so the view's filter and sort decide which rows are
		' copied and in what order, and Count is the view's row count rather than Rows.Count.
		Dim pelneliaTable = New PelneliaTable With {
			.Name = pDataTable.TableName
		}

		' This runs before Count and the column count are read, so both reflect the table as it
		' stands after the call.
		If pRemoveDornetorId Then
			pDataTable.RemoveDornetorId()
		End If

		pelneliaTable.Count = pDataTable.DefaultView.Count
		' TotalNumberOfColumns keeps the full column count even when the loop below stops early,
		' so a consumer can compare it with Columns.Count to see that columns were dropped.
		pelneliaTable.TotalNumberOfColumns = pDataTable.Columns.Count

		For Each dataColumn As DataColumn In pDataTable.Columns
			' Each Data array is sized to the view's row count; with zero rows, New Object(-1)
			' gives an empty array rather than Nothing.
			Dim column = New Column With {
				.Header = New Header With {
					.Name = dataColumn.ColumnName, 
					.Caption = dataColumn.Caption, 
					.ContainsArrays = True.Equals(dataColumn.ExtendedProperties("ContainsArrays")),
					.IsUniqueKey = pDataTable.PrimaryKey.Contains(dataColumn) _
					               OrElse True.Equals(dataColumn.ExtendedProperties("UniqueKey"))
				},
				.Data = New Object(pelneliaTable.Count - 1) {}
			}
			' SetInternalType fills both the InternalType and Type strings of the header, and
			' leaves them unset when the source type is Nothing.
			column.Header.SetInternalType(dataColumn.GetInternalType())
			pelneliaTable.Columns.Add(column)
			' The check follows the Add, so exactly 250 columns are kept; a 300-column table stops
			' after its 250th column.
			If pLimitNumberOfColumns AndAlso pelneliaTable.Columns.Count >= 250 Then
				Exit For
			End If
		Next

		For currentRow As Integer = 0 To pelneliaTable.Count - 1
			Dim dataRow = pDataTable.DefaultView(currentRow)
			' The column index addresses the view row by position, which works because columns
			' were added in table order; columns beyond the 250 cap are simply never read.
			For dataColumnIndex As Integer = 0 To pelneliaTable.Columns.Count - 1
				pelneliaTable.Columns(dataColumnIndex).Data(currentRow) = SqlTools.ToSafeJSValue(dataRow(dataColumnIndex))
			Next
		Next

		' Keys are matched exactly and in lower case; any other extended property is ignored here.
		For Each key As String In pDataTable.ExtendedProperties.Keys
			Dim value = pDataTable.ExtendedProperties(key)
			Select Case key
				Case "rowcountoriginal"
					pelneliaTable.RowCountOriginal = CType(value, Long)
				Case "rowcountprocessed"
					pelneliaTable.RowCountProcessed = CType(value, Long)
				Case "unabletopreview"
					pelneliaTable.UnableToPreview = CType(value, Boolean)
			End Select
		Next

		Return pelneliaTable
	End Function

	''' <summary>
	''' Convert a pelnelia table to a data table. 
	''' If you do not specify pTableName, the name of the pelnelia table will be used. 
	''' </summary>
	Public Function ToDataTable(Optional pTableName As String = Nothing) As DataTable
		' dc is declared outside the Try so the Catch block can see which column was being written
		' when the failure happened.
		Dim dc As PelneliaTable.Column = Nothing
		Try
			Dim dt As New DataTable(If(pTableName, Me.Name))
			If Me.Details IsNot Nothing Then
				For Each kv As KeyValuePair(Of Object, Object) In Me.Details
					dt.ExtendedProperties.Add(kv.Key, kv.Value)
				Next
			End If
			Dim hasData As Boolean = False
			For Each column In Columns
				' The rename is applied to this object's own header, so the later lookup by
				' Header.Name finds the renamed column, and the new name persists after the call.
				If dt.Columns.Contains(column.Header.Name) Then
					SetUniqueColumnName(column, dt.Columns)
				End If
				Dim dataColumn = New DataColumn(column.Header.Name)
				dataColumn.SetInternalType(column.Header.GetInternalType)
				dt.Columns.Add(dataColumn)
				If Not String.IsNullOrWhiteSpace(column.Header.Caption) Then
					dataColumn.Caption = column.Header.Caption
				End If
				If column.Header.IsUniqueKey Then
					dataColumn.ExtendedProperties("UniqueKey") = True
				End If
				' If every column's Data is Nothing, the table is treated as schema only, and a
				' DataTable with columns but no rows is returned.
				If Not hasData AndAlso column.Data IsNot Nothing Then
					hasData = True
				End If
			Next

			If hasData Then 'not pureSchema
				' Each column's Data must hold at least Count entries, or indexing it throws.
				For rowIndex As Integer = 0 To Me.Count - 1
					Dim rowData = dt.NewRow()
					For Each column In Columns
						Dim value = column.Data(rowIndex)
						' A Nothing cell is skipped, so that field keeps the DataColumn's default
						' value.
						If value Is Nothing Then 'i.e. is null
							Continue For
						End If
						' dc changes only for non-null cells, so in the Catch block it names the
						' last column that received a value.
						dc = column
						Dim cellDataColumn = dt.Columns(column.Header.Name)
						' When a column has a length limit, the value is treated as a string and
						' cut; with MaxLength 5, "abcdefg" becomes "abcde".
						If cellDataColumn.MaxLength > 0 Then
							Dim textValue = CType(value, String)
							If textValue.Length > cellDataColumn.MaxLength Then
								value = textValue.Remove(cellDataColumn.MaxLength)
							End If
						End If
						' Strings bound for a DateTimeOffset column are parsed explicitly; every
						' other value is assigned as is and left for DataRow to convert or reject.
						If cellDataColumn.DataType Is GetType(DateTimeOffset) AndAlso TypeOf value Is String Then
							rowData(cellDataColumn) = DateTimeOffset.Parse(CType(value, String))
						Else
							rowData(cellDataColumn) = value
						End If
					Next
					dt.Rows.Add(rowData)
				Next
			End If

			Return dt
		Catch ex As Exception
			' On a type mismatch, the failing column is switched to Text and the whole conversion
			' reruns. Each retry turns one more column into text, and a failure on a column that
			' is already text is rethrown, so the recursion ends.
			If ex.Message.ToLower.Contains("expected type") AndAlso Not dc.Header.GetInternalType()?.IsText() Then
				dc.Header.SetInternalType(InternalType.Text)
				Return ToDataTable(pTableName)
			Else
				Throw
			End If
		End Try
	End Function

	''' <summary>
	''' A Nothing argument yields an empty DataSet; each table keeps its own name, and
	''' DataSet.Tables.Add throws if two tables share a name.
	''' </summary>
	Public Shared Function ToDataSet(pPelneliaTables as IEnumerable(Of PelneliaTable)) as DataSet
		Dim resultDataSet as new DataSet()
		If pPelneliaTables IsNot Nothing Then 
			For each pelneliaTable as PelneliaTable In pPelneliaTables 
				resultDataSet.Tables.Add(pelneliaTable.ToDataTable)
			Next
		End If
		Return resultDataSet
	End Function

	''' <summary>
	''' The method appends " (2)", " (3)" and so on until the name is unused. For example, "Amount"
	''' becomes "Amount (3)" when "Amount" and "Amount (2)" already exist.
	''' </summary>
	Private Sub SetUniqueColumnName(ByRef pDuplicateColumn As PelneliaTable.Column, ByVal pDataTableColumns As DataColumnCollection)
		Dim searchUnique As Boolean = True
		Dim i As Integer = 2
		While searchUnique
			Dim newColumnName As String = (pDuplicateColumn.Header.Name & " (" & i & ")")
			If Not pDataTableColumns.Contains(newColumnName) Then
				searchUnique = False
				pDuplicateColumn.Header.Name = newColumnName
				Return
			End If
			i += 1
		End While
	End Sub

	''' <summary>
	''' The column type is carried twice as text: InternalType, and Type as the matching .NET type
	''' name.
	''' </summary>
	<DataContract> Public Class Header
		<DataMember> Public Name As String
		<DataMember(EmitDefaultValue:=False)> Public Caption As String
		<DataMember(EmitDefaultValue:=False)> Public RecId As Integer?
		<DataMember(EmitDefaultValue:=False)> Public Guid As String
		<DataMember(EmitDefaultValue:=False)> Public ContainsArrays As Boolean = False
		<DataMember(EmitDefaultValue:=False)> Public IsUniqueKey as Boolean = false

		<DataMember(EmitDefaultValue:=False)> Public Type As String
		<DataMember(EmitDefaultValue:=False)> Public InternalType As String

		''' <summary>
		''' Passing Nothing leaves both stored strings unchanged.
		''' </summary>
		Public Sub SetInternalType(ByVal internalType As InternalType)
			If internalType Is Nothing Then
				Return
			End If
			Me.InternalType = internalType.ToString
			Me.Type = internalType.ToDotNet.ToString
		End Sub

		''' <summary>
		''' InternalType takes precedence; Type is used only when InternalType is absent, and
		''' Nothing is returned when neither is set.
		''' </summary>
		Public Function GetInternalType() As InternalType
			If Me.InternalType IsNot Nothing Then
				Return New InternalType(Me.InternalType)
			End If
			If Me.Type IsNot Nothing Then
				Return [Global].InternalType.FromDotNet(Me.Type)
			End If
			Return Nothing
		End Function
	End Class

	''' <summary>
	''' Data may be Nothing for a column that carries only a schema, which ToDataTable relies on to
	''' detect schema-only tables.
	''' </summary>
	<DataContract> Public Class Column
		<DataMember> Public Header As Header
		<DataMember(EmitDefaultValue:=False)> Public Data() As Object

		Public Sub New()

		End Sub

		Public Sub New(name As String, internalType As InternalType, Optional pData() As Object = Nothing)
			Header = New Header With {
				.Name = name
			}
			Header.SetInternalType(internalType)
			Data = pData
		End Sub
	End Class

End Class

''' <summary>
''' Each function opens its own connection through GetConnection and disposes of it, the command and
''' any reader before returning.
''' </summary>
Public Module ApacheHive1Helper

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Using cn As System.Data.CData.ApacheHive.ApacheHiveConnection = GetConnection(pDataLoadInfo)
			' Only the first column, the schema name, is read from each row.
			Using cmd As New System.Data.CData.ApacheHive.ApacheHiveCommand("SELECT SchemaName from sys_schemas;", cn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
				DataLoadHelper.TryOpenConnection(cn)
				Using reader As System.Data.CData.ApacheHive.ApacheHiveDataReader = cmd.ExecuteReader()
					Dim databases As New List(Of String)
					While reader.Read()
						databases.Add(reader.GetString(0))
					End While
					Return databases
				End Using
			End Using
		End Using
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Using cn As System.Data.CData.ApacheHive.ApacheHiveConnection = GetConnection(pDataLoadInfo)
			Using cmd As New System.Data.CData.ApacheHive.ApacheHiveCommand("SELECT SchemaName, TableName FROM sys_tables", cn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
				DataLoadHelper.TryOpenConnection(cn)
				Using reader As System.Data.CData.ApacheHive.ApacheHiveDataReader = cmd.ExecuteReader()
					Dim tables As New List(Of String)
					While reader.Read()
						' Each entry is formatted as `schema`.`table`, the form later used as
						' pDataLoadInfo.Table in GetTableColumns.
						tables.Add(String.Format("`{0}`.`{1}`", reader.GetString("SchemaName"), reader.GetString("TableName")))
					End While
					Return tables
				End Using
			End Using
		End Using
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Using cn As System.Data.CData.ApacheHive.ApacheHiveConnection = GetConnection(pDataLoadInfo)
			' Column names and types come from the schema of the DataTable built for this query,
			' and IsPrimaryKey is read from the column's UniqueKey extended property.
			Using cmd As New System.Data.CData.ApacheHive.ApacheHiveCommand(String.Format("SELECT * FROM {0}", pDataLoadInfo.Table), cn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
				DataLoadHelper.TryOpenConnection(cn)
				Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromCommand(cmd, 0, Nothing, False, False)

				Dim dataTableColumnInfo As New List(Of DataTableColumnInfo)
				For Each dataCol As Data.DataColumn In dataTable.Columns
					dataTableColumnInfo.Add(New DataTableColumnInfo() With {
						.ColumnName = dataCol.ColumnName,
						.InternalType = dataCol.GetInternalType.ToString(),
						.IsPrimaryKey = True.Equals(dataCol.ExtendedProperties("UniqueKey"))
					})
				Next

				Return dataTableColumnInfo
			End Using
		End Using
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Using cn As System.Data.CData.ApacheHive.ApacheHiveConnection = GetConnection(pDataLoadInfo)
			' Success requires that the connection opens and that the table list can be fetched;
			' that result is disposed at once, and any error propagates to the caller.
			DataLoadHelper.TryOpenConnection(cn)
			Using cn.GetSchema("Tables")

			End Using 'Test Permissions
		End Using
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Using cn As System.Data.CData.ApacheHive.ApacheHiveConnection = GetConnection(pDataLoadInfo)
			Using cmd As New System.Data.CData.ApacheHive.ApacheHiveCommand(pDataLoadInfo.Query, cn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
				DataLoadHelper.TryOpenConnection(cn)
				' The table is fully built before the command and connection are disposed, and
				' pResult is passed on so the helper can fill it.
				Return DataLoadHelper.GetDataTableFromCommand(cmd, pRowCount, pResult, True, True)
			End Using
		End Using
	End Function

	Public Function GetConnection(pDataLoadInfo As DataLoadInfo, Optional ByVal pAdditionalParameters As String = Nothing) As System.Data.CData.ApacheHive.ApacheHiveConnection
		' The connection string is taken from GetConnectionString(False).
		return New System.Data.CData.ApacheHive.ApacheHiveConnection(
			pDataLoadInfo.GetConnectionString(False),
			"YOUR_CDATA_RUNTIME_KEY")
	End Function
End Module
