Imports System.Data.Odbc
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The data loader's other sources through the real service (started by the fixture) and the
''' stand-in: MySQL against the local MariaDB, ODBC through the DSN "dltest" (unixODBC, MariaDB
''' driver) and LDAP against the local slapd, all of which .ci/run sets up; then the Hive source,
''' whose TestConnection must come back with the provider's licence refusal.
''' </summary>
<Collection("dataloader")>
Public Class SourceJobTests

	Private ReadOnly F As DataLoaderFixture

	Public Sub New(fixture As DataLoaderFixture)
		F = fixture
		' Seeds src9 through the same ODBC DSN the tests read from. CREATE TABLE IF NOT EXISTS and
		' INSERT IGNORE, together with the primary key on id, let this run again for every test
		' instance without failing or adding duplicate rows. Row 3 has a NULL name, which the
		' preview test expects as its third value.
		Using cn As New OdbcConnection("DSN=dltest;UID=dltest;PWD=dltest")
			cn.Open()
			For Each statement In {"CREATE TABLE IF NOT EXISTS src9 (id INT PRIMARY KEY, name VARCHAR(20), amount DECIMAL(10,2))",
							 "INSERT IGNORE INTO src9 VALUES (1, 'alpha', 1.50), (2, 'beta', 2.25), (3, NULL, -3.00), (4, 'delta', 4.00), (5, 'epsilon', 5.75)"}
				Using cmd As New OdbcCommand(statement, cn)
					cmd.ExecuteNonQuery()
				End Using
			Next
		End Using
	End Sub

	''' <summary>A DataLoadInfo for a source reachable here, with the given fields replaced.</summary>
	Private Shared Function Info(source As String, ParamArray changes() As Object) As String
		Dim o As JObject
		' Case Else covers "ldap". There the Server value carries the directory base after the
		' slash, and LDAPColumns lists the attributes to read.
		Select Case source
			Case "mysql"
				o = JObject.FromObject(New With {.Server = "127.0.0.1", .Port = 3306, .AuthUser = "dltest", .AuthPassword = "dltest", .Database = "dltest", .Query = "SELECT * FROM src9 ORDER BY id"})
			Case "odbc"
				o = JObject.FromObject(New With {.OdbcUseDsn = True, .OdbcDsn = "dltest", .ConnectionStringParameters = "UID=dltest;PWD=dltest", .Query = "SELECT * FROM src9 ORDER BY id"})
			Case Else
				o = JObject.FromObject(New With {.Server = "127.0.0.1/ou=people,dc=example,dc=org", .AuthUser = "cn=admin,dc=example,dc=org", .AuthPassword = "admin", .LDAPFilter = "(objectClass=inetOrgPerson)", .LDAPColumns = "uid cn mail"})
		End Select
		' These shared fields are set after the source-specific object is built and before the
		' overrides, so a caller can still replace any of them.
		o("DataConnectionType") = source : o("UploadBatchSize") = 2 : o("CommandTimeout") = 30 : o("ConnectionTimeout") = 10
		' Changes are read as name/value pairs. For example, Info("mysql", "MaxRows", 3) sets
		' o("MaxRows") to 3. An odd count would index past the end of the array.
		For i = 0 To changes.Length - 1 Step 2
			o(CStr(changes(i))) = JToken.FromObject(changes(i + 1))
		Next
		Return o.ToString()
	End Function

	Private Function LoadData(info As String, endpoint As String) As JObject
		' Starts the job and reads its JobWorkerTaskRecId. The answer for that job is then awaited
		' at the given endpoint with a limit of 60.
		Dim request As JToken = F.Admin("run", info, "method=LoadData")
		Return F.WaitAnswer($"job={request("request")("JobWorkerTaskRecId")}&endpoint={endpoint}", 60)
	End Function

	<Theory>
	<InlineData("mysql", 5)>
	<InlineData("odbc", 5)>
	<InlineData("ldap", 1)>
	Public Sub LoadData_RowsArrive(source As String, count As Integer)
		' Each source loads into its own target table, so the theory cases don't read each other's
		' rows.
		Dim table = "src_" & source
		Dim answer = LoadData(Info(source, "DataLoadTable", table), "ReportSuccess")
		Assert.NotNull(answer)
		Assert.Contains("Rows sent:" & vbTab & count, CStr(answer("Log")))
		Dim rows As JArray = F.Admin("rows", Nothing, "table=" & table)("rows")
		Assert.Equal(count, rows.Count)
		' LDAP rows are recognised by the mail value of the jdoe entry. MySQL and ODBC rows are
		' recognised by the name of the fifth seeded row.
		Assert.Contains(rows, Function(r) r.Values(Of String)().Contains(If(source = "ldap", "jdoe@example.org", "epsilon")))
	End Sub

	<Fact>
	Public Sub MySql_BadQueryReportsTheMySqlFailure()
		' The query names a table that doesn't exist, so the job is awaited at ReportFailure
		' rather than ReportSuccess.
		Dim answer = LoadData(Info("mysql", "Query", "SELECT * FROM no_such_table", "DataLoadTable", "src_bad"), "ReportFailure")
		Assert.Equal(107, CInt(answer("ExitCode")))
		Assert.Contains("no_such_table' doesn't exist", CStr(answer("Log")))
	End Sub

	<Theory>
	<InlineData("mysql", "AuthPassword", "wrong", "Access denied")>
	<InlineData("odbc", "ConnectionStringParameters", "UID=dltest;PWD=wrong", "An unknown error occurred while testing the connection. 205")>
	<InlineData("ldap", "AuthPassword", "wrong", "Invalid Credentials")>
	Public Sub TestConnection_GoodAndWrongPassword(source As String, field As String, wrong As String, message As String)
		' The unchanged settings must succeed first, so the failure that follows can come only
		' from the one replaced field.
		Assert.Equal("Success", CStr(F.Run("TestConnection", Info(source), "TestDataConnectionCallback")("Message")))
		Dim answer = CStr(F.Run("TestConnection", Info(source, field, wrong), "TestDataConnectionCallback")("Message"))
		Assert.NotEqual("Success", answer)
		Assert.Contains(message, answer)
	End Sub

	<Theory>
	<InlineData("mysql", "`dltest`.`src9`", "dltest")>
	<InlineData("odbc", "src9", Nothing)>
	Public Sub ListsDatabasesTablesAndPreview(source As String, table As String, database As String)
		' For ODBC, database is Nothing, so GetDatabases is skipped.
		If database IsNot Nothing Then Assert.Contains(database, F.Run("GetDatabases", Info(source), "GetDatabasesCallback")("Databases").Values(Of String)())
		Assert.Contains(table, F.Run("GetTables", Info(source), "GetTablesCallback")("Tables").Values(Of String)())
		Dim columns = F.Run("GetTableColumns", Info(source, "Table", "src9"), "GetTableColumnsCallback")("DataTableColumnInfos")
		Assert.Equal({"id", "name", "amount"}, columns.Select(Function(c) CStr(c("ColumnName"))).ToArray())
		' Data holds JSON as a string. After parsing, First.First is the value of its first
		' property.
		Dim preview As JToken = JObject.Parse(CStr(F.Run("PreviewData", Info(source, "MaxRows", 3), "PreviewDataCallback")("Data"))).First.First
		' Column 1 is name. MaxRows 3 limits the preview to ids 1 to 3, and id 3 holds NULL, which
		' reads back as Nothing.
		Assert.Equal({"alpha", "beta", Nothing}, preview("Columns")(1)("Data").Values(Of String)().ToArray())
	End Sub

	<Fact>
	Public Sub Ldap_PreviewReadsTheEntries()
		Dim preview As JToken = JObject.Parse(CStr(F.Run("PreviewData", Info("ldap"), "PreviewDataCallback")("Data"))).First.First
		Assert.Contains(preview("Columns"), Function(c) CStr(c("Header")("Name")) = "mail" AndAlso c("Data").Values(Of String)().Contains("jdoe@example.org"))
	End Sub

	<Fact>
	Public Sub ApacheHive1_ReportsTheProviderLicenceRefusal()
		' Built directly rather than through Info, so none of the shared fields such as
		' UploadBatchSize are set.
		Dim info = JObject.FromObject(New With {.DataConnectionType = "apachehive1", .Server = "127.0.0.1", .Port = 1, .AuthUser = "u", .AuthPassword = "p", .Database = "db", .ConnectionTimeout = 5})
		Dim answer = CStr(F.Run("TestConnection", info.ToString(), "TestDataConnectionCallback")("Message"))
		Assert.Contains("Could not find a valid license", answer)
		' Requires the specific licence refusal and rules out the generic unknown-error message.
		Assert.DoesNotContain("unknown error", answer)
	End Sub

End Class
