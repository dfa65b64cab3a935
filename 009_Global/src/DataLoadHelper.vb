' Turns the result of a database command into a DataTable whose columns carry type metadata, and
' reduces such a table to serializable column metadata. GetDataTableFromCommand runs the command,
' trying a schema-only read when zero rows are requested, then passes the reader to
' GetDataTableFromReader. That method builds the columns from the reader's schema and copies up to
' the requested number of rows. Size, precision, scale and type names are stored in each column's
' ExtendedProperties, which the table overload of GetTableMetaData reads back. ConvertSqlType
' turns provider type names into SQL Server-style type strings, from which each column's internal
' type is derived.
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Public Module DataLoadHelper
    <Extension()>
    Public Function GetTableMetaData(pCommand As IDbCommand, ByRef pResult As DataLoaderResult, Optional pCancelAfter As Boolean = False) As TableMetaData

        ' A row limit of 0 makes the loader try a schema-only read and skip row filling, so only
        ' column definitions are built before the metadata is extracted.
        Dim TempTable = GetDataTableFromCommand(pCommand, 0, pResult, pCancelAfter, True)

        Return TempTable.GetTableMetaData()

    End Function

    <Extension()>
    Public Function GetTableMetaData(pTable As DataTable) As TableMetaData

        Dim tmp As New List(Of TableColumnMetaData)
        For Each col As DataColumn In pTable.Columns
            ' Columns loaded through GetDataTableFromReader store these properties as boxed
            ' Integers, so the DirectCasts succeed. For other tables, the fallbacks apply: an
            ' empty type name, the column's MaxLength for the size, and 0 for precision and scale.
            tmp.Add(New TableColumnMetaData With {.ColumnName = col.ColumnName, .DataTypeName = (If(col.ExtendedProperties("DataTypeName"), "")).ToString(),
                .ColumnSize = DirectCast(If(col.ExtendedProperties("ColumnSize"), col.MaxLength), Integer), .NumericPrecision = DirectCast(If(col.ExtendedProperties("NumericPrecision"), 0), Integer),
                .NumericScale = DirectCast(If(col.ExtendedProperties("NumericScale"), 0), Integer)})
        Next

        Return New TableMetaData With {.Columns = tmp}

    End Function

    ''' <summary>
    ''' The reader is always disposed in the Finally block. When pCancelAfter is set, the command is
    ''' cancelled first, which the metadata overload can request because it reads no rows.
    ''' </summary>
    Public Function GetDataTableFromCommand(pCommand As IDbCommand, Optional pMaxRows As Integer? = Nothing, Optional pDataLoaderResult As DataLoaderResult = Nothing, Optional pCancelAfter As Boolean = False, Optional pRenameDornetorId As Boolean = True) As DataTable

        Dim myReader As IDataReader = Nothing

        Try
            If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.NewLine("Executing request... ", True, Enums.FormattingOptions.Regular, False, False)

            ' Nullable Equals is False when no limit is given, so a schema-only read is attempted
            ' only for an explicit limit of 0. A provider that rejects it falls through to a
            ' normal execution.
            If pMaxRows.Equals(0) Then
                Try
                    myReader = pCommand.ExecuteReader(CommandBehavior.SchemaOnly)
                Catch ex As DbException
                    ' Notes: 0 max rows is not supported by all providers (i.e. impala).
                End Try
            End If

            ' A schema-only reader that reports no fields is discarded so that the full execution
            ' below can supply the columns.
            If myReader IsNot Nothing AndAlso myReader.FieldCount = 0 Then myReader.Dispose() : myReader = Nothing
            If myReader Is Nothing Then myReader = pCommand.ExecuteReader()

            If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.Write("OK", Enums.FormattingOptions.Regular)

            Return GetDataTableFromReader(myReader, pMaxRows, pDataLoaderResult, pRenameDornetorId)
        Finally
            If pCancelAfter Then pCommand.Cancel()
            If myReader IsNot Nothing Then myReader.Dispose()
        End Try

    End Function

    Public Function GetDataTableFromReader(pReader As IDataReader, Optional pMaxRows As Integer? = Nothing, Optional pDataLoaderResult As DataLoaderResult = Nothing,
                                           Optional pRenameDornetorId As Boolean = True) As DataTable

        ' A result without columns cannot produce a table, so it fails here before any schema work
        ' begins.
        If pReader.FieldCount = 0 Then Throw New TalvoLioException("The response does not contain any column.", Nothing)

        If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.NewLine("Getting schema... ", True, Enums.FormattingOptions.Regular, False, False)

        ' Get table structure
        Dim mySchemaTable As DataTable

        Try
            mySchemaTable = pReader.GetSchemaTable()
        Catch ex As Exception
            ' Note: Some connectors do not implement GetSchemaTable (i.e. Dornetorpan ADO.NET driver)
            mySchemaTable = Nothing
        End Try

        ' The substitute schema has only ColumnName and DataType. Every later Contains check for
        ' size, type names or keys therefore fails, and each column's type comes from its .NET
        ' type.
        If mySchemaTable Is Nothing Then
            mySchemaTable = New DataTable()
            mySchemaTable.Columns.Add("ColumnName", GetType(String))
            mySchemaTable.Columns.Add("DataType", GetType(Type))
            For i = 0 To pReader.FieldCount - 1
                mySchemaTable.Rows.Add(pReader.GetName(i), pReader.GetFieldType(i))
            Next
        End If

        If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.Write("OK", Enums.FormattingOptions.Regular)
        If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.NewLine("Converting to table... ", True, Enums.FormattingOptions.Regular, False, False)

        Dim myTable As New DataTable

        Dim mySchemaRow As DataRow

        Dim myColumnNames As New List(Of String)

        For Each mySchemaRow In mySchemaTable.Rows

            Dim myColumnName As String = DirectCast(mySchemaRow("ColumnName"), String)

            ' BuildValidColumnName receives the names accepted so far. Each accepted name is
            ' recorded right after, so later columns are checked against it.
            If String.IsNullOrEmpty(myColumnName) Then Throw New DataLoaderException("A column does not have a name.", Nothing)

            SqlTools.BuildValidColumnName(myColumnName, myColumnNames, pRenameDornetorId)

            myColumnNames.Add(myColumnName)

            Dim myColumn As New DataColumn(myColumnName)

            ' Assigning Nothing to an Integer gives 0. A size, precision or scale that the schema
            ' does not provide stays 0, and ConvertSqlType treats a size of 0 as unbounded.
            Dim mySize As Integer = Nothing
            Dim myPrecision As Integer = Nothing
            Dim myScale As Integer = Nothing

            If mySchemaTable.Columns.Contains("ColumnSize") AndAlso Not mySchemaRow.IsNull("ColumnSize") Then mySize = CInt(mySchemaRow("ColumnSize")) : myColumn.ExtendedProperties.Add("ColumnSize", mySize)

            If mySchemaTable.Columns.Contains("NumericPrecision") AndAlso Not mySchemaRow.IsNull("NumericPrecision") Then myPrecision = CInt(mySchemaRow("NumericPrecision")) : myColumn.ExtendedProperties.Add("NumericPrecision", myPrecision)

            If mySchemaTable.Columns.Contains("NumericScale") AndAlso Not mySchemaRow.IsNull("NumericScale") Then myScale = CInt(mySchemaRow("NumericScale")) : myColumn.ExtendedProperties.Add("NumericScale", myScale)

            Dim myTypeName As String = Nothing
            Dim mySqlType As String = Nothing

            ' DataTypeName takes priority over TypeName. The connector code passed along only
            ' changes how ConvertSqlType maps date types.
            If mySchemaTable.Columns.Contains("DataTypeName") AndAlso Not mySchemaRow.IsNull("DataTypeName") Then
                myTypeName = DirectCast(mySchemaRow("DataTypeName"), String)
                mySqlType = ConvertSqlType(myTypeName, mySize, myScale, myPrecision, "sqlserver")
            ElseIf mySchemaTable.Columns.Contains("TypeName") AndAlso Not mySchemaRow.IsNull("TypeName") Then
                myTypeName = DirectCast(mySchemaRow("TypeName"), String)
                mySqlType = ConvertSqlType(myTypeName, mySize, myScale, myPrecision, "oracle")
            End If

            Dim myInternalType As InternalType

            ' With a provider type name, the internal type comes from the converted SQL type
            ' string, for example varchar with size 50 gives varchar(50). Otherwise it comes from
            ' the .NET field type, and a text type gets the schema size as its length when that
            ' size is known.
            If myTypeName IsNot Nothing Then
                myInternalType = InternalType.FromSql(mySqlType)
                myColumn.ExtendedProperties.Add("DataTypeName", myTypeName)
                myColumn.ExtendedProperties.Add("SqlFullType", mySqlType)
            Else
                Dim myDotNetType As Type = CType(mySchemaRow("DataType"), Type)
                myInternalType = InternalType.FromDotNet(myDotNetType)
                If mySize <> 0 AndAlso myInternalType.IsText Then myInternalType = myInternalType.WithLength(mySize, 0)
                myColumn.ExtendedProperties.Add("DataTypeName", myInternalType.ToDotNet.FullName)
            End If

            myColumn.SetInternalType(myInternalType)

            ' True.Equals is False for DBNull or missing flags, so only an explicit True for
            ' IsUnique or IsKey marks the column as a unique key.
            If (mySchemaTable.Columns.Contains("IsUnique") AndAlso True.Equals(mySchemaRow("IsUnique"))) OrElse (mySchemaTable.Columns.Contains("IsKey") AndAlso True.Equals(mySchemaRow("IsKey"))) Then myColumn.ExtendedProperties.Add("UniqueKey", True)

            myTable.Columns.Add(myColumn)

        Next

        If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.Write("OK", Enums.FormattingOptions.Regular)

        Dim myColumnCount As Integer = 0

        ' Integer.Equals with a boxed nullable is True only when pMaxRows holds 0. In that case
        ' rows are not read, and the table keeps only its columns.
        If Not myColumnCount.Equals(pMaxRows) Then

            If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.NewLine("Filling data... ", True, Enums.FormattingOptions.Regular, False, False)

            ' One buffer is reused for every row, because GetValues overwrites it on each call.
            Dim myValues(myTable.Columns.Count - 1) As Object

            ' Without a limit, reading stops only when the reader is exhausted. With pMaxRows 5,
            ' at most 5 rows are added even if more are available.
            While (Not pMaxRows.HasValue OrElse myTable.Rows.Count < pMaxRows) AndAlso pReader.Read()

                pReader.GetValues(myValues)

                Dim myDataRow As DataRow = myTable.Rows.Add()

                ' Bounding by both counts keeps the copy within the buffer and the table when the
                ' reader's field count differs from the number of built columns.
                myColumnCount = Math.Min(pReader.FieldCount, myTable.Columns.Count) - 1

                For i = 0 To myColumnCount
                    Dim myValue As Object = myValues(i)
                    ' Null and DBNull values are skipped, so those cells keep the new row's
                    ' default value.
                    If myValue IsNot Nothing AndAlso Not IsDBNull(myValue) Then
                        Dim myColumn As DataColumn = myTable.Columns(i)
                        ' Values bound for string columns are converted to text. A byte array
                        ' becomes its decimal byte values joined without separators, so {1, 2, 3}
                        ' becomes "123".
                        If myColumn.DataType Is GetType(String) Then
                            If TypeOf myValue Is Byte() Then myValue = String.Join("", DirectCast(myValue, Byte()))
                            If Not TypeOf myValue Is String() Then myValue = myValue?.ToString
                            ' When a column declares a MaxLength, longer text is cut to fit. With
                            ' MaxLength 10, a 12-character value keeps its first 10 characters.
                            If myColumn.MaxLength > 0 AndAlso DirectCast(myValue, String).Length > myColumn.MaxLength Then myValue = DirectCast(myValue, String).Remove(myColumn.MaxLength) ' Fix for SAP/HANA connector that returns columns with length upper than the declared one in the schema table
                        End If
                        myDataRow(myColumn) = myValue
                    End If
                Next

            End While

            If pDataLoaderResult IsNot Nothing Then pDataLoaderResult.OutputLog.Write("OK (" & myTable.Rows.Count & " rows)", Enums.FormattingOptions.Regular)

        End If

        Return myTable

    End Function

    ''' <summary>
    ''' The type name is matched case-insensitively, and unrecognised names become nvarchar(max).
    ''' Pass-through cases return the name with its original casing.
    ''' </summary>
    Public Function ConvertSqlType(pSqlType As String, pSize As Integer, pScale As Integer, pPrecision As Integer, connectorCode As String) As String

        Select Case pSqlType.ToLower
            Case "uniqueidentifier", "float", "real", "tinyint", "integer", "smallint", "int", "bigint", "bit", "boolean", "smallmoney", "money"
                Return pSqlType
            Case "numeric"
                Return "numeric(" & pPrecision & "," & pScale & ")"
            Case "decimal"
                Return "decimal(" & pPrecision & "," & pScale & ")"
            ' A precision of 0 gives float, and a scale of 0 gives bigint. For example, number
            ' with precision 10 and scale 2 gives numeric(10,2).
            Case "number", "double precision"
                If pPrecision = 0 Then Return "float"
                If pScale = 0 Then Return "bigint"
                Return "numeric(" & pPrecision & "," & pScale & ")"
            Case "text", "varcharmax"
                Return "varchar(max)"
            Case "ntext", "nvarcharmax"
                Return "nvarchar(max)"
            Case "varchar", "varchar2"
                ' A size of 0, a negative size or a size above 8000 gives varchar(max). Size 50
                ' gives varchar(50), and size 9000 gives varchar(max).
                If pSize <= 0 OrElse pSize > 8000 Then Return "varchar(max)" Else Return "varchar(" & pSize & ")"
            Case "nvarchar", "nvarchar2"
                If pSize <= 0 OrElse pSize > 4000 Then Return "nvarchar(max)" Else Return "nvarchar(" & pSize & ")"
            Case "char"
                If pSize <= 0 OrElse pSize > 4000 Then Return "char(max)" Else Return "char(" & pSize & ")"
            Case "nchar"
                If pSize <= 0 OrElse pSize > 4000 Then Return "nchar(max)" Else Return "nchar(" & pSize & ")"
            Case "date", "datetime", "smalldatetime"
                ' The Oracle connector code maps all three names to datetime. Other connectors
                ' keep the name as given.
                If "oracle".Equals(connectorCode, StringComparison.InvariantCultureIgnoreCase) Then
                    Return "datetime"
                Else
                    Return pSqlType
                End If
            Case "datetime2", "timestamp without time zone", "timestamp with time zone"
                ' The scale is used as the fractional-seconds precision, so datetime2 with scale 7
                ' gives datetime2(7).
                Return "datetime2(" & pScale & ")"
            Case "datetimeoffset"
                Return "datetimeoffset(" & pScale & ")"
            Case "time", "time without time zone"
                Return "time(" & pScale & ")"

            Case "xml"
                Return "nvarchar(max)"
            ' Only the bare name timestamp arrives here, since the timestamp-with-zone variants
            ' are matched in an earlier case.
            Case "timestamp", "rowversion"
                Return "varbinary(8)" ' Fixed length
            Case "varbinarymax"
                Return "varbinary(max)"
            Case "varbinary"
                If pSize <= 0 OrElse pSize > 4000 Then Return "varbinary(max)" Else Return "varbinary(" & pSize & ")"
            Case "binary"
                If pSize <= 0 OrElse pSize > 4000 Then Return "binary(max)" Else Return "binary(" & pSize & ")"
            Case Else
                Return "nvarchar(max)"
        End Select

    End Function

    ''' <summary>
    ''' Any failure while opening the connection is rethrown as TalvoLioException carrying the
    ''' connection error code, with the original exception attached.
    ''' </summary>
    <Extension()>
    Public Sub TryOpenConnection(connection As IDbConnection)
        Try
            connection.Open()
        Catch ex As Exception
            Throw New TalvoLioException(Enums.ErrorCodes.DataProcessor.CouldNotConnectToDatabase, ex) ' Do not translate 205 message for telemetry purpose
        End Try
    End Sub

End Module
