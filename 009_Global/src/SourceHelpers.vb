Imports System.Data.SqlClient
Imports MySqlConnector
Imports Devart.Data.Oracle
Imports System.Data.CData.MongoDB

''' <summary>
''' What the database helpers share: a list read from the first column of a query, the
''' columns of a table and a preview of a query, on a connection the helper builds. Connections
''' are opened directly, so the driver's own exception reaches the DataSource callers, which let it
''' through as is; with pTryOpen (the PostgreSQL helper) they are opened through
''' DataLoadHelper.TryOpenConnection instead.
''' </summary>
Friend Module SourceHelperCommon

	''' <summary>
	''' pTryOpen chooses between the shared open helper and the driver's own Open. The driver's Open
	''' lets its exception through unchanged.
	''' </summary>
	Private Sub Open(pConnection As IDbConnection, pTryOpen As Boolean)
		If pTryOpen Then DataLoadHelper.TryOpenConnection(pConnection) Else pConnection.Open()
	End Sub

	''' <summary>
	''' ReadList owns pConnection: the Using disposes it on return or on error, so callers pass a
	''' new connection for each call. Command text and timeout are set before opening. Every row
	''' goes through pFormat in reader order, and a query with no rows gives an empty list.
	''' </summary>
	Friend Function ReadList(pConnection As IDbConnection, pSql As String, pDataLoadInfo As DataLoadInfo, pFormat As Func(Of IDataRecord, String), Optional pTryOpen As Boolean = False) As List(Of String)
		Using pConnection
			Using cmd As IDbCommand = pConnection.CreateCommand()
				cmd.CommandText = pSql
				cmd.CommandTimeout = pDataLoadInfo.CommandTimeout
				Open(pConnection, pTryOpen)
				Using reader As IDataReader = cmd.ExecuteReader()
					Dim values As New List(Of String)
					While reader.Read()
						values.Add(pFormat(reader))
					End While
					Return values
				End Using
			End Using
		End Using
	End Function

	''' <summary>
	''' Ownership works as in ReadList. The table text goes into the query exactly as given, so it
	''' must already be in the source's own quoting, such as "public.people" or a name returned by
	''' GetTables.
	''' </summary>
	Friend Function GetTableColumns(pConnection As IDbConnection, pDataLoadInfo As DataLoadInfo, Optional pTryOpen As Boolean = False) As List(Of DataTableColumnInfo)
		Using pConnection
			Using cmd As IDbCommand = pConnection.CreateCommand()
				cmd.CommandText = String.Format("SELECT * FROM {0}", pDataLoadInfo.Table)
				cmd.CommandTimeout = pDataLoadInfo.CommandTimeout
				Open(pConnection, pTryOpen)
				' The call passes a row count of 0 and both flags False. Only the columns of the
				' returned table are used below.
				Dim dataTable As DataTable = DataLoadHelper.GetDataTableFromCommand(cmd, 0, Nothing, False, False)
				Dim dataTableColumnInfo As New List(Of DataTableColumnInfo)
				' One entry is added per result column, in result order. The type name comes from
				' GetInternalType.
				For Each dataCol As DataColumn In dataTable.Columns
					' True.Equals gives True only when the UniqueKey extended property holds the
					' Boolean True. A missing (Nothing) or non-Boolean value gives False without
					' throwing.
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

	''' <summary>
	''' The user's Query runs with pRowCount and pResult passed on and both flags True. The
	''' connection is disposed once the table is returned.
	''' </summary>
	Friend Function GetDataTable(pConnection As IDbConnection, pDataLoadInfo As DataLoadInfo, pRowCount As Integer, pResult As DataLoaderResult, Optional pTryOpen As Boolean = False) As DataTable
		Using pConnection
			Using cmd As IDbCommand = pConnection.CreateCommand()
				cmd.CommandText = pDataLoadInfo.Query
				cmd.CommandTimeout = pDataLoadInfo.CommandTimeout
				Open(pConnection, pTryOpen)
				Return DataLoadHelper.GetDataTableFromCommand(cmd, pRowCount, pResult, True, True)
			End Using
		End Using
	End Function

	''' <summary>
	''' Success means the query ran and its rows were read without an exception. Convert.ToString
	''' reads the first column whatever its type, and the values are discarded.
	''' </summary>
	Friend Sub TestConnection(pConnection As IDbConnection, pDataLoadInfo As DataLoadInfo, pSql As String)
		ReadList(pConnection, pSql, pDataLoadInfo, Function(r) Convert.ToString(r(0)))
	End Sub

End Module

''' <summary>MySQL sources over MySqlConnector.</summary>
Public Module MySqlHelper

	''' <summary>
	''' pListDatabases goes on to GetConnectionString, which decides what the listing connection
	''' string holds.
	''' </summary>
	Public Function GetConnection(pDataLoadInfo As DataLoadInfo, Optional pListDatabases As Boolean = False) As MySqlConnection
		Return New MySqlConnection(pDataLoadInfo.GetConnectionString(pListDatabases))
	End Function

	''' <summary>Opens the connection and sets the session's character set when one is given.</summary>
	Public Sub OpenAndSetConnection(pConnection As MySqlConnection, pDataLoadInfo As DataLoadInfo)
		' The character set is sent as a parameter rather than pasted into the SQL. A blank
		' CharSet leaves the server's result character set as it is.
		DataLoadHelper.TryOpenConnection(pConnection)
		If Not String.IsNullOrWhiteSpace(pDataLoadInfo.CharSet) Then
			Using cmd As New MySqlCommand("SET character_set_results = @charset", pConnection)
				cmd.Parameters.AddWithValue("@charset", pDataLoadInfo.CharSet)
				cmd.ExecuteNonQuery()
			End Using
		End If
	End Sub

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' The listing connection is used so databases can be listed before one is chosen.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo, True), "SHOW DATABASES", pDataLoadInfo, Function(r) r.GetString(0))
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' Only tables of the connection's current database (DATABASE()) are listed. Names are
		' backtick-quoted with inner backticks doubled, so database shop and table a`b give
		' `shop`.`a``b`.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo), "SELECT TABLE_SCHEMA, TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() ORDER BY TABLE_NAME", pDataLoadInfo,
										   Function(r) String.Format("`{0}`.`{1}`", r.GetString(0).Replace("`", "``"), r.GetString(1).Replace("`", "``")))
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Return SourceHelperCommon.GetTableColumns(GetConnection(pDataLoadInfo), pDataLoadInfo)
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		' SELECT 1 is the smallest round trip that proves the login and a working query.
		SourceHelperCommon.TestConnection(GetConnection(pDataLoadInfo), pDataLoadInfo, "SELECT 1")
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Return SourceHelperCommon.GetDataTable(GetConnection(pDataLoadInfo), pDataLoadInfo, pRowCount, pResult)
	End Function

End Module

''' <summary>SQL Server sources over SqlClient.</summary>
Public Module SqlServerHelper

	Public Function GetConnection(pDataLoadInfo As DataLoadInfo, Optional pListDatabases As Boolean = False) As SqlConnection
		Return New SqlConnection(pDataLoadInfo.GetConnectionString(pListDatabases))
	End Function

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' Every database on the server is returned, sorted by name, over the listing connection.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo, True), "SELECT name FROM sys.databases ORDER BY name", pDataLoadInfo, Function(r) r.GetString(0))
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' Each schema and table pair is formatted into one name by SqlTools.ToSafeIdentifier.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo), "SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.TABLES ORDER BY TABLE_SCHEMA, TABLE_NAME", pDataLoadInfo,
										   Function(r) SqlTools.ToSafeIdentifier(r.GetString(0), r.GetString(1)))
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Return SourceHelperCommon.GetTableColumns(GetConnection(pDataLoadInfo), pDataLoadInfo)
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		SourceHelperCommon.TestConnection(GetConnection(pDataLoadInfo), pDataLoadInfo, "SELECT 1")
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Return SourceHelperCommon.GetDataTable(GetConnection(pDataLoadInfo), pDataLoadInfo, pRowCount, pResult)
	End Function

End Module

''' <summary>Oracle sources over the Devart driver.</summary>
Public Module OracleHelper

	Public Function GetConnection(pDataLoadInfo As DataLoadInfo, Optional pListDatabases As Boolean = False) As OracleConnection
		Return New OracleConnection(pDataLoadInfo.GetConnectionString(pListDatabases))
	End Function

	''' <summary>The service names of the server (listed in place of databases).</summary>
	Public Function GetServices(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' Service names take the place of databases here and are read over the listing connection.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo, True), "SELECT NAME FROM V$SERVICES ORDER BY NAME", pDataLoadInfo, Function(r) r.GetString(0))
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' Tables and views of every owner the user can see are merged with UNION ALL, in no set
		' order. Names are double-quoted exactly as read.
		Return SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo), "SELECT OWNER, TABLE_NAME FROM ALL_TABLES UNION ALL SELECT OWNER, VIEW_NAME FROM ALL_VIEWS", pDataLoadInfo,
										   Function(r) String.Format("""{0}"".""{1}""", r.GetString(0), r.GetString(1)))
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Return SourceHelperCommon.GetTableColumns(GetConnection(pDataLoadInfo), pDataLoadInfo)
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		' An Oracle SELECT needs a FROM clause, so the one-row DUAL table serves.
		SourceHelperCommon.TestConnection(GetConnection(pDataLoadInfo), pDataLoadInfo, "SELECT 1 FROM DUAL")
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Return SourceHelperCommon.GetDataTable(GetConnection(pDataLoadInfo), pDataLoadInfo, pRowCount, pResult)
	End Function

End Module

''' <summary>MongoDB sources over the CData MongoDB provider.</summary>
Public Module MongoDBHelper

	''' <summary>
	''' The connection string is always built with pListDatabases False, since this source lists no
	''' databases.
	''' </summary>
	Public Function GetConnection(pDataLoadInfo As DataLoadInfo) As MongoDBConnection
		Return New MongoDBConnection(pDataLoadInfo.GetConnectionString(False))
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' The connection is opened directly, and names come from the TABLE_NAME column of the
		' provider's Tables schema.
		Using cn As MongoDBConnection = GetConnection(pDataLoadInfo)
			cn.Open()
			Using schema As DataTable = cn.GetSchema("Tables")
				Return schema.Rows.Cast(Of DataRow).Select(Function(row) CStr(row("TABLE_NAME"))).ToList()
			End Using
		End Using
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Return SourceHelperCommon.GetTableColumns(GetConnection(pDataLoadInfo), pDataLoadInfo)
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		' Listing the tables serves as the connection test; the list is discarded.
		GetTables(pDataLoadInfo)
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Return SourceHelperCommon.GetDataTable(GetConnection(pDataLoadInfo), pDataLoadInfo, pRowCount, pResult)
	End Function

End Module

''' <summary>
''' MongoDB sources through the mongo shell: each call runs the shell with --eval and reads what
''' it prints, one line at a time.
''' </summary>
Public Module MongoDBShellHelper

	''' <summary>
	''' Runs pScript in the mongo shell. Each output line goes to pOutput when given (which returns
	''' False to stop reading); otherwise the output is returned.
	''' </summary>
	Public Function ExecuteScript(pScript As String, pDataLoadInfo As DataLoadInfo, Optional pDefaultOptions As Dictionary(Of String, String) = Nothing, Optional pOutput As Func(Of String, Boolean) = Nothing) As String
		' The caller's default options, or an empty set, start the argument list. The builder is
		' disposed when the Using ends.
		Using lArguments As New MongoShellArgumentBuilder(If(pDefaultOptions, New Dictionary(Of String, String)))
			' Quiet and Norc stop a banner or startup script from adding lines to the output,
			' which is read line by line.
			lArguments.AddOption(MongoShellOptions.Quiet, Nothing)
			lArguments.AddOption(MongoShellOptions.Norc, Nothing)
			lArguments.AddOption(MongoShellOptions.Host, pDataLoadInfo.Server)
			' Port 0 leaves the shell's default port.
			If pDataLoadInfo.Port <> 0 Then lArguments.AddOption(MongoShellOptions.Port, pDataLoadInfo.Port.ToString())
			lArguments.AddOption(MongoShellOptions.Username, pDataLoadInfo.AuthUser)
			lArguments.AddOption(MongoShellOptions.Password, pDataLoadInfo.AuthPassword)
			lArguments.AddOption(MongoShellOptions.AuthenticationDatabase, pDataLoadInfo.AuthDatabase)
			lArguments.AddOption(MongoShellOptions.AuthenticationMechanism, pDataLoadInfo.AuthMechanism)
			' TLS and its authority, client certificate and certificate password are passed only
			' when UseSSL is set.
			If pDataLoadInfo.UseSSL Then
				lArguments.AddOption(MongoShellOptions.TLS, Nothing)
				lArguments.AddOption(MongoShellOptions.TLSOptions.CAFile, pDataLoadInfo.SSLAuthorityCert)
				lArguments.AddOption(MongoShellOptions.TLSOptions.CertificateKeyFile, pDataLoadInfo.SSLClientCert)
				lArguments.AddOption(MongoShellOptions.TLSOptions.CertificateKeyFilePassword, pDataLoadInfo.SSLClientCertPassword)
			End If
			' The script goes in through Eval, added after all connection options.
			lArguments.AddOption(MongoShellOptions.Eval, pScript)

			' The database is a quoted positional argument after the options, or "test" when none
			' is set. Redirecting both streams needs UseShellExecute False.
			Dim lStartInfo As New ProcessStartInfo("mongo", lArguments.ToString() & " " & MongoShellArgumentBuilder.DoubleQuotedString(If(String.IsNullOrEmpty(pDataLoadInfo.Database), "test", pDataLoadInfo.Database))) With {
				.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
			Using lProcess As Process = Process.Start(lStartInfo)
				' Standard error is read to its end in the background while standard output is
				' read line by line. This way a full error pipe cannot block the shell while this
				' loop waits on output.
				Dim lError As Task(Of String) = lProcess.StandardError.ReadToEndAsync()
				Dim lOutput As New StringBuilder
				Dim lLine As String = lProcess.StandardOutput.ReadLine()
				While lLine IsNot Nothing
					' Without pOutput every line is collected for the return value. With pOutput,
					' lines are handed over and not collected, so the returned text is empty.
					If pOutput Is Nothing Then
						lOutput.AppendLine(lLine)
					ElseIf Not pOutput(lLine) Then
						' When pOutput returns False the shell is killed and the loop ends with
						' lLine still holding the last line.
						lProcess.Kill()
						Exit While
					End If
					lLine = lProcess.StandardOutput.ReadLine()
				End While
				lProcess.WaitForExit()
				' An error is raised only when the output was read to its end and the exit code is
				' nonzero. Its message joins standard error and the collected output, trimmed.
				If lProcess.ExitCode <> 0 AndAlso lLine Is Nothing Then ' not when stopped by pOutput
					Throw New TalvoLioException(String.Join(Environment.NewLine, lError.Result, lOutput.ToString()).Trim(), Nothing)
				End If
				Return lOutput.ToString()
			End Using
		End Using
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		' The shell prints the ping's ok value. A failure surfaces only through the exit-code
		' check in ExecuteScript.
		ExecuteScript("db.runCommand({ping: 1}).ok", pDataLoadInfo)
	End Sub

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		' The output holds one name per line. Splitting on CR and LF and dropping empty entries
		' handles both CRLF and LF, and gives an empty list for empty output.
		Return ExecuteScript("db.getCollectionNames().join('\n')", pDataLoadInfo).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
	End Function

	''' <summary>The fields of the first document of the collection, each as text.</summary>
	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		' The collection name is quoted by DoubleQuotedString, and any doubled quote is then
		' turned into \" for the JavaScript string. Only the first document is read; for an empty
		' collection "if (d)" prints nothing, which gives an empty list. Every field is typed
		' Text, and only _id is marked as primary key.
		Dim lScript As String = $"var d = db.getCollection({MongoShellArgumentBuilder.DoubleQuotedString(pDataLoadInfo.Table).Replace("""""", "\""")}).findOne(); if (d) Object.keys(d).join('\n')"
		Return ExecuteScript(lScript, pDataLoadInfo).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
			Select(Function(name) New DataTableColumnInfo With {.ColumnName = name, .InternalType = Enums.InternalType.Text, .IsPrimaryKey = (name = "_id")}).ToList()
	End Function

End Module
