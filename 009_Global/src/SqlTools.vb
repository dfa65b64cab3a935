' Helpers that build SQL text by hand: bracket-quoting identifiers, quoting string literals,
' forming comments, deriving unique column names, and writing DECLARE statements that mirror a set
' of SqlParameter objects. Stringify and ToSafeJSValue turn database values, including nested
' collections, into plain strings or objects, with dates in fixed text formats.
' GenerateParametersDeclaration relies on ToSafeString and ToSafeUnicodeString for text values,
' and BuildValidColumnName keeps names within ColumnName_MaxLength.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Globalization

Public Module SqlTools

	''' <summary>
	''' Matches SQL Server's 128-character limit for identifiers.
	''' </summary>
	Public Const ColumnName_MaxLength As Integer = 128

	Function ToSafeIdentifier(ByVal ParamArray pParts() As String) As String
		' Each part is bracketed and its closing brackets are doubled, so ("dbo", "a]b") yields
		' [dbo].[a]]b].
		Return String.Join(".", pParts.Select(Function(Part) String.Format("[{0}]", Part.Replace("]", "]]"))))
	End Function

	Function ToSafeString(ByVal pString As String) As String
		' Nothing becomes the bare keyword NULL; otherwise single quotes are doubled, so O'Neil
		' becomes 'O''Neil'.
		If pString IsNot Nothing Then Return "'" & pString.Replace("'", "''") & "'" Else Return "NULL"
	End Function

	Function ToSafeUnicodeString(ByVal pString As String) As String
		If pString IsNot Nothing Then Return "N'" & pString.Replace("'", "''") & "'" Else Return "NULL"
	End Function

	Function Stringify(ByVal obj As Object) As String
		' Collection members are joined without quoting, so {1, Nothing, "a"} becomes [1,,a], with
		' a Nothing element leaving an empty slot.
		If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
		If (Not TypeOf obj Is String) AndAlso TypeOf obj Is IEnumerable Then
			Dim values As New List(Of Object)
			For Each [value] In DirectCast(obj, IEnumerable)
				values.Add(Stringify([value]))
			Next
			Return ("[" & String.Join(",", values) & "]")
		Else
			Return ToSafeJSValue(obj).ToString
		End If
	End Function

	Function ToSafeJSValue(ByVal obj As Object) As Object
		If IsDBNull(obj) Then Return Nothing
		If (Not TypeOf obj Is String) AndAlso TypeOf obj Is IEnumerable Then
			Dim values As New List(Of Object)
			For Each [value] In DirectCast(obj, IEnumerable)
				values.Add(ToSafeJSValue([value]))
			Next
			Return values.ToArray
		ElseIf TypeOf obj Is Date Then
			Return DirectCast(obj, Date).ToString("yyyy-MM-dd HH:mm:ss.fffffff")
		ElseIf TypeOf obj Is Date? Then
			Return DirectCast(obj, Date).ToString("yyyy-MM-dd HH:mm:ss.fffffff")
		ElseIf TypeOf obj Is DateTimeOffset Then
			Return ((DirectCast(obj, DateTimeOffset)).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ"))
		ElseIf TypeOf obj Is DateTimeOffset? Then
			Return ((DirectCast(obj, DateTimeOffset)).ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ"))
		ElseIf TypeOf obj Is TimeSpan Then
			' The span's ticks are read as a time of day, so whole days drop out: a span of 1 day
			' 2 hours prints as 02:00:00.0000000.
			Return New DateTime(DirectCast(obj, TimeSpan).Ticks).ToString("HH:mm:ss.fffffff")
		Else
			Return obj
		End If
	End Function

	Function ToSafeComment(ByVal comment As String) As String
		' Carriage returns and line feeds are removed so the text cannot run past the end of the
		' single-line comment.
		Return String.Format("-- {0}", comment.Replace(vbCr, "").Replace(vbLf, ""))
	End Function

	''' <summary>
	''' Renames pColumnName so that is both valid and unique
	''' </summary>
	''' <param name="pColumnName">The column name to check in reference to pPreviousColumnNames, and remnamed in case of conflict</param>
	''' <param name="pPreviousColumnNames">An array of all column names using which the source column name should be compared</param>
	''' <param name="pRenameDornetorId">Whether to rename any instance of DornetorId to DornetorId (1) in order to avoid conflict with the system-managed DornetorId column.</param>
	Sub BuildValidColumnName(ByRef pColumnName As String, ByVal pPreviousColumnNames As IEnumerable(Of String), Optional ByVal pRenameDornetorId As Boolean = True)

		' DornetorId is treated as already taken, so an incoming column of that name, in any letter
		' case, gets a numeric suffix.
		If pRenameDornetorId Then pPreviousColumnNames = New String() {"DornetorId"}.Concat(pPreviousColumnNames)

		If pColumnName.Length > ColumnName_MaxLength Then pColumnName = pColumnName.Substring(0, ColumnName_MaxLength)

		' replace new line chars
		pColumnName = pColumnName.Replace(vbCr, " ").Replace(vbLf, " ")

		' trim
		pColumnName = pColumnName.Trim

		Dim i As Integer = 0

		Dim lNewColumnName = pColumnName
		' The comparison ignores case, so "name" conflicts with an existing "Name".
		While pPreviousColumnNames.Any(Function(OtherColumnName) String.Equals(OtherColumnName, lNewColumnName, StringComparison.OrdinalIgnoreCase))

			i = i + 1
			Dim si = " (" & i.ToString() & ")"
			' The base name is shortened to leave room for the suffix: a 128-character name with "
			' (1)" keeps its first 124 characters. Each retry builds from the unsuffixed name,
			' giving " (2)", " (3)" and so on.
			lNewColumnName = pColumnName.Substring(0, Math.Min(pColumnName.Length, ColumnName_MaxLength - si.Length)) & si

		End While

		pColumnName = lNewColumnName

	End Sub

	''' <summary>Generates a string containing SQL parameters declaration</summary>
	Function GenerateParametersDeclaration(ByVal parameters As Dictionary(Of String, Object)) As String
		Return GenerateParametersDeclaration(parameters.Select(Function(parameter As KeyValuePair(Of String, Object)) New SqlParameter(parameter.Key, parameter.Value)).ToList)
	End Function

	''' <summary>Generates a string containing SQL parameters declaration</summary>
	Function GenerateParametersDeclaration(ByVal sqlParameters As IEnumerable(Of SqlParameter)) As String
		Dim sb As New StringBuilder
		For Each prm In sqlParameters
			' Statements are separated by line breaks and each ends in a semicolon; an empty
			' parameter set yields an empty string.
			If sb.Length > 0 Then sb.AppendLine()
			sb.Append("DECLARE ").Append(prm.ParameterName)
			sb.Append(" AS ").Append(prm.SqlDbType.ToString)
			' A positive Size takes precedence over precision, and only Decimal also writes its
			' scale, as in Decimal(18,2).
			If prm.Size > 0 Then
				sb.Append("(").Append(prm.Size).Append(")")
			ElseIf prm.Precision > 0 Then
				If prm.SqlDbType = SqlDbType.Decimal Then
					sb.Append("(").Append(prm.Precision).Append(",").Append(prm.Scale).Append(")")
				Else
					sb.Append("(").Append(prm.Precision).Append(")")
				End If
			End If
			sb.Append(" = ")
			If prm.Value Is Nothing Then
				sb.Append("NULL")
			ElseIf TypeOf prm.Value Is Boolean Then
				sb.Append(If(CBool(prm.Value), "1", "0"))
			ElseIf (TypeOf prm.Value Is String OrElse TypeOf prm.Value Is Date OrElse TypeOf prm.Value Is DateTimeOffset OrElse TypeOf prm.Value Is Guid) Then
				If prm.SqlDbType = SqlDbType.NVarChar OrElse prm.SqlDbType = SqlDbType.NChar OrElse prm.SqlDbType = SqlDbType.NText Then
					sb.Append(ToSafeUnicodeString(prm.SqlValue.ToString))
				Else
					sb.Append(ToSafeString(prm.SqlValue.ToString))
				End If
			ElseIf TypeOf prm.Value Is Double OrElse TypeOf prm.Value Is Single OrElse TypeOf prm.Value Is Decimal Then
				' Invariant culture keeps the decimal separator a period, whatever the machine's
				' locale.
				sb.Append(Convert.ToString(prm.Value, CultureInfo.InvariantCulture))
			Else
				sb.Append(prm.SqlValue.ToString)
			End If
			sb.Append(";")
		Next
		Return sb.ToString
	End Function

End Module
