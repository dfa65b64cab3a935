Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' One test per hub job of the data loader, run through the real service (started by the fixture)
''' against the data service stand-in and the local PostgreSQL, then the error paths of LoadData.
''' </summary>
<Collection("dataloader")>
Public Class DataLoaderJobTests

	Private ReadOnly F As DataLoaderFixture

	Public Sub New(fixture As DataLoaderFixture)
		F = fixture
	End Sub

	Private Function LoadData(info As String, endpoint As String) As JObject
		Dim request As JToken = F.Admin("run", info, "method=LoadData")
		Return F.WaitAnswer($"job={request("request")("JobWorkerTaskRecId")}&endpoint={endpoint}", 60)
	End Function

	<Fact>
	Public Sub D1_StartsRegistersAndReportsStatus()
		Dim status As JToken = F.Admin("status", Nothing)
		Assert.Contains(status("registrations"), Function(r) CStr(r("Token")) = DataLoaderFixture.Token)
		Dim answer = F.Run("Status", DataLoaderFixture.PgInfo(), "GetStatusCallback")
		Assert.True(CBool(answer("IsTokenValid")))
	End Sub

	<Theory>
	<InlineData("postgresql")>
	<InlineData("amazonredshift")>
	Public Sub D2_LoadData_SendsEveryRowAndReportsSuccess(source As String)
		Dim table = "people_" & source
		Dim answer = LoadData(DataLoaderFixture.PgInfo("DataConnectionType", source, "DataLoadTable", table), "ReportSuccess")
		Assert.NotNull(answer)
		Assert.Contains("Rows sent:" & vbTab & "1234", CStr(answer("Log")))
		Dim rows As JArray = F.Admin("rows", Nothing, "table=" & table)("rows")
		Assert.Equal(1234, rows.Count)
	End Sub

	<Fact>
	Public Sub D2_LoadData_BadQueryReportsFailure()
		Dim answer = LoadData(DataLoaderFixture.PgInfo("Query", "SELECT * FROM no_such_table", "DataLoadTable", "bad_query"), "ReportFailure")
		Assert.NotNull(answer)
		Assert.Equal(123, CInt(answer("ExitCode")))
	End Sub

	<Fact>
	Public Sub D2_LoadData_RepeatedTableIsDropped()
		Assert.NotNull(LoadData(DataLoaderFixture.PgInfo("Query", "SELECT 1 AS one", "DataLoadTable", "repeat_me"), "ReportSuccess"))
		Dim request As JToken = F.Admin("run", DataLoaderFixture.PgInfo("Query", "SELECT 1 AS one", "DataLoadTable", "repeat_me"), "method=LoadData")
		Assert.NotNull(F.WaitAnswer($"request={request("guid")}&endpoint=AcknowledgeDataLoad", 30))
		Thread.Sleep(3000)
		Assert.Empty(CType(F.Admin("answers", Nothing, $"job={request("request")("JobWorkerTaskRecId")}"), JArray))
	End Sub

	<Fact>
	Public Sub D3_TestConnection_GoodAndWrongPassword()
		Assert.Equal("Success", CStr(F.Run("TestConnection", DataLoaderFixture.PgInfo(), "TestDataConnectionCallback")("Message")))
		Dim wrong = F.Run("TestConnection", DataLoaderFixture.PgInfo("AuthPassword", "wrong"), "TestDataConnectionCallback")
		Assert.NotEqual("Success", CStr(wrong("Message")))
	End Sub

	<Fact>
	Public Sub D4_GetServers_Answers()
		Assert.NotNull(F.Run("GetServers", DataLoaderFixture.PgInfo(), "GetServersCallback"))
	End Sub

	<Fact>
	Public Sub D5_GetDatabases()
		Dim answer = F.Run("GetDatabases", DataLoaderFixture.PgInfo(), "GetDatabasesCallback")
		Assert.Contains("dltest", answer("Databases").Values(Of String)())
	End Sub

	<Fact>
	Public Sub D6_GetTablesAndColumns()
		Assert.Contains("""public"".""people""", F.Run("GetTables", DataLoaderFixture.PgInfo(), "GetTablesCallback")("Tables").Values(Of String)())
		Dim columns = F.Run("GetTableColumns", DataLoaderFixture.PgInfo("Table", "public.people"), "GetTableColumnsCallback")("DataTableColumnInfos")
		Assert.Equal({"id", "name", "born", "salary"}, columns.Select(Function(c) CStr(c("ColumnName"))).ToArray())
	End Sub

	<Fact>
	Public Sub D7_PreviewData_StopsAtMaxRows()
		Dim answer = F.Run("PreviewData", DataLoaderFixture.PgInfo("MaxRows", 3), "PreviewDataCallback")
		Dim table As JToken = JObject.Parse(CStr(answer("Data"))).First.First
		Assert.Equal(3, table("Columns")(0)("Data").Count())
	End Sub

	<Fact>
	Public Sub D8_Logs()
		LoadData(DataLoaderFixture.PgInfo("Query", "SELECT 2 AS two", "DataLoadTable", "for_the_log"), "ReportSuccess")
		Assert.Contains(F.Run("GetLog", DataLoaderFixture.PgInfo(), "GetLogCallback")("Entries"), Function(e) CStr(e("Type")) = "postgresql" AndAlso CStr(e("Status")) = "ok")
		Assert.Contains("Data Loader is now ready and listening.", CStr(F.Run("GetSystemLog", DataLoaderFixture.PgInfo(), "GetSystemLogCallback")("MessageRest")))
		Assert.Contains("Task has not been found.", CStr(F.Run("GetTaskLog", DataLoaderFixture.PgInfo("JobWorkerTaskRecId", 424242), "GetTaskLogCallback")("json")))
	End Sub

	<Fact>
	Public Sub D9_AbortUnknownTaskAndConnectionCheck()
		F.Admin("push", "[424243]", "method=AbortTask")
		Dim abort = F.WaitAnswer("job=424243&endpoint=ReportFailure", 30)
		Assert.Equal(4, CInt(abort("ErrorCode")))
		Dim connection As String = F.Admin("status", Nothing)("registrations").Last()("ConnectionId")
		F.Admin("push", $"[""{connection}""]", "method=ConnectionCheck&connection=" & connection)
		Assert.NotNull(F.WaitAnswer("endpoint=ConnectionCheckCallback", 30))
	End Sub

	<Fact>
	Public Sub D10_SecondaryTokens_AddListRemove()
		Dim token = Guid.NewGuid().ToString()
		F.Admin("tokens", Nothing, "add=" & token)
		Dim info = $"{{""AuthPassword"":""{token}""}}"
		Assert.NotNull(F.Run("AddSecondaryTokenFromAdminAPI", info, "AddSecondaryTokenCallback"))
		Assert.Contains(token, F.Run("ListSecondaryTokens", "{}", "ListSecondaryTokensCallback")("SecondaryTokens").Values(Of String)())
		Assert.NotNull(F.Run("RemoveSecondaryTokenFromAdminAPI", info, "RemoveSecondaryTokenCallback"))
		Assert.DoesNotContain(token, F.Run("ListSecondaryTokens", "{}", "ListSecondaryTokensCallback")("SecondaryTokens").Values(Of String)())
	End Sub

	<Fact>
	Public Sub D11_SingleSignOn_BindsAgainstLdap()
		Dim login = "login-" & Guid.NewGuid().ToString("N")
		Dim info = JObject.FromObject(New With {.LDAPPath = "LDAP://127.0.0.1:389/ou=people,dc=example,dc=org", .Domain = "example", .Username = "jdoe", .Password = "secret",
											 .AttributeEmail = "mail", .AttributeFirstName = "givenName", .AttributeLastName = "sn", .AttributeLogon = "uid", .LoginHubConnectionId = login})
		F.Admin("push", New JArray(info).ToString(), "method=SingleSignOn")
		Dim answers As JArray = Nothing
		For i = 1 To 60
			answers = F.Admin("answers", Nothing, "endpoint=SingleSignOnCallback")
			If answers.Any(Function(a) CStr(a("Answer")("LoginHubConnectionId")) = login) Then Exit For
			Thread.Sleep(500)
		Next
		Dim result = Enumerable.First(answers, Function(a) CStr(a("Answer")("LoginHubConnectionId")) = login)("Answer")("result")
		' slapd answers the bind itself: the known-error branch, not an unknown error.
		Assert.False(CBool(result("ErrorIsUnknown")))
	End Sub

End Class
