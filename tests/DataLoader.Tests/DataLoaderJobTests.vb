Imports System.IO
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

	''' <summary>
	''' LoadData answers are looked up by the request's JobWorkerTaskRecId rather than its guid,
	''' because the success and failure reports name the job.
	''' </summary>
	Private Function LoadData(info As String, endpoint As String) As JObject
		Dim request As JToken = F.Admin("run", info, "method=LoadData")
		Return F.WaitAnswer($"job={request("request")("JobWorkerTaskRecId")}&endpoint={endpoint}", 60)
	End Function

	<Fact>
	Public Sub StartsRegistersAndReportsStatus()
		' The loader's registration carries the fixture token, and the Status answer confirms the
		' token is accepted.
		Dim status As JToken = F.Admin("status", Nothing)
		Assert.Contains(status("registrations"), Function(r) CStr(r("Token")) = DataLoaderFixture.Token)
		Dim answer = F.Run("Status", DataLoaderFixture.PgInfo(), "GetStatusCallback")
		Assert.True(CBool(answer("IsTokenValid")))
	End Sub

	<Theory>
	<InlineData("postgresql")>
	<InlineData("amazonredshift")>
	Public Sub LoadData_SendsEveryRowAndReportsSuccess(source As String)
		Dim table = "people_" & source
		Dim answer = LoadData(DataLoaderFixture.PgInfo("DataConnectionType", source, "DataLoadTable", table), "ReportSuccess")
		Assert.NotNull(answer)
		Assert.Contains("Rows sent:" & vbTab & "1234", CStr(answer("Log")))
		Dim rows As JArray = F.Admin("rows", Nothing, "table=" & table)("rows")
		Assert.Equal(1234, rows.Count)
	End Sub

	<Fact>
	Public Sub LoadData_BadQueryReportsFailure()
		' A query on a missing table must report failure with exit code 123.
		Dim answer = LoadData(DataLoaderFixture.PgInfo("Query", "SELECT * FROM no_such_table", "DataLoadTable", "bad_query"), "ReportFailure")
		Assert.NotNull(answer)
		Assert.Equal(123, CInt(answer("ExitCode")))
	End Sub

	<Fact>
	Public Sub LoadData_RepeatedTableIsDropped()
		' The first load into repeat_me succeeds. The second request for the same table is
		' acknowledged, but 3 s later its job still has no answer on any endpoint.
		Assert.NotNull(LoadData(DataLoaderFixture.PgInfo("Query", "SELECT 1 AS one", "DataLoadTable", "repeat_me"), "ReportSuccess"))
		Dim request As JToken = F.Admin("run", DataLoaderFixture.PgInfo("Query", "SELECT 1 AS one", "DataLoadTable", "repeat_me"), "method=LoadData")
		Assert.NotNull(F.WaitAnswer($"request={request("guid")}&endpoint=AcknowledgeDataLoad", 30))
		Thread.Sleep(3000)
		Assert.Empty(CType(F.Admin("answers", Nothing, $"job={request("request")("JobWorkerTaskRecId")}"), JArray))
	End Sub

	<Fact>
	Public Sub TestConnection_GoodAndWrongPassword()
		' The same info is sent first with the right password, then with "wrong"; only the first
		' answers Success.
		Assert.Equal("Success", CStr(F.Run("TestConnection", DataLoaderFixture.PgInfo(), "TestDataConnectionCallback")("Message")))
		Dim wrong = F.Run("TestConnection", DataLoaderFixture.PgInfo("AuthPassword", "wrong"), "TestDataConnectionCallback")
		Assert.NotEqual("Success", CStr(wrong("Message")))
	End Sub

	<Fact>
	Public Sub GetServers_ListsNoneForASourceWithoutEnumeration()
		' Only the sqlserver source enumerates servers; the others answer success with an empty list.
		Dim answer = F.Run("GetServers", DataLoaderFixture.PgInfo(), "GetServersCallback")
		Assert.Equal("Success", CStr(answer("Message")))
		Assert.Empty(answer("Servers"))
	End Sub

	<Fact>
	Public Sub GetDatabases()
		Dim answer = F.Run("GetDatabases", DataLoaderFixture.PgInfo(), "GetDatabasesCallback")
		' The list is read over the maintenance database, yet it must include dltest.
		Assert.Contains("dltest", answer("Databases").Values(Of String)())
	End Sub

	<Fact>
	Public Sub GetTablesAndColumns()
		' Table names come back double-quoted as schema and table. Columns must come in the
		' table's own order.
		Assert.Contains("""public"".""people""", F.Run("GetTables", DataLoaderFixture.PgInfo(), "GetTablesCallback")("Tables").Values(Of String)())
		Dim columns = F.Run("GetTableColumns", DataLoaderFixture.PgInfo("Table", "public.people"), "GetTableColumnsCallback")("DataTableColumnInfos")
		Assert.Equal({"id", "name", "born", "salary"}, columns.Select(Function(c) CStr(c("ColumnName"))).ToArray())
	End Sub

	<Fact>
	Public Sub PreviewData_StopsAtMaxRows()
		' Data is JSON text whose first property holds the table. With MaxRows 3, its first column
		' must hold exactly 3 of the 1234 rows.
		Dim answer = F.Run("PreviewData", DataLoaderFixture.PgInfo("MaxRows", 3), "PreviewDataCallback")
		Dim table As JToken = JObject.Parse(CStr(answer("Data"))).First.First
		Assert.Equal(3, table("Columns")(0)("Data").Count())
	End Sub

	<Fact>
	Public Sub Logs()
		' A load runs first so the job log holds a postgresql entry with status ok.
		LoadData(DataLoaderFixture.PgInfo("Query", "SELECT 2 AS two", "DataLoadTable", "for_the_log"), "ReportSuccess")
		Assert.Contains(F.Run("GetLog", DataLoaderFixture.PgInfo(), "GetLogCallback")("Entries"), Function(e) CStr(e("Type")) = "postgresql" AndAlso CStr(e("Status")) = "ok")
		' A line with nothing after its level must not fail the whole system log.
		File.AppendAllText(Path.Combine(F.WorkDir, "loader", "dataloader.log"), "[2026-12-17 00:00:00 UTC][Information]" & vbCrLf)
		' With the short line appended, the system log must still come back and include the ready
		' message.
		Assert.Contains("Data Loader is now ready and listening.", CStr(F.Run("GetSystemLog", DataLoaderFixture.PgInfo(), "GetSystemLogCallback")("MessageRest")))
		' Task id 424242 was never run, so the loader reports "not found" instead of failing.
		Assert.Contains("Task has not been found.", CStr(F.Run("GetTaskLog", DataLoaderFixture.PgInfo("JobWorkerTaskRecId", 424242), "GetTaskLogCallback")("json")))
	End Sub

	<Fact>
	Public Sub AbortUnknownTaskAndConnectionCheck()
		' Aborting a task that never started still reports failure for that job, with error code
		' 4.
		F.Admin("push", "[424243]", "method=AbortTask")
		Dim abort = F.WaitAnswer("job=424243&endpoint=ReportFailure", 30)
		Assert.Equal(4, CInt(abort("ErrorCode")))
		' ConnectionCheck is pushed to the last registered connection and must be answered within
		' 30 s.
		Dim connection As String = F.Admin("status", Nothing)("registrations").Last()("ConnectionId")
		F.Admin("push", $"[""{connection}""]", "method=ConnectionCheck&connection=" & connection)
		Assert.NotNull(F.WaitAnswer("endpoint=ConnectionCheckCallback", 30))
	End Sub

	<Fact>
	Public Sub SecondaryTokens_AddListRemove()
		Dim token = Guid.NewGuid().ToString()
		F.Admin("tokens", Nothing, "add=" & token)
		Dim info = $"{{""AuthPassword"":""{token}""}}"
		Assert.NotNull(F.Run("AddSecondaryTokenFromAdminAPI", info, "AddSecondaryTokenCallback"))
		Assert.Contains(token, F.Run("ListSecondaryTokens", "{}", "ListSecondaryTokensCallback")("SecondaryTokens").Values(Of String)())
		Assert.NotNull(F.Run("RemoveSecondaryTokenFromAdminAPI", info, "RemoveSecondaryTokenCallback"))
		Assert.DoesNotContain(token, F.Run("ListSecondaryTokens", "{}", "ListSecondaryTokensCallback")("SecondaryTokens").Values(Of String)())
	End Sub

	<Fact>
	Public Sub SingleSignOn_BindsAgainstLdap()
		' The right password authenticates and maps first name, last name and mail from their
		' attributes. A wrong one is a known failure with "Invalid Credentials".
		Dim good = SingleSignOn("secret")
		Assert.True(CBool(good("IsAuthenticated")))
		Assert.Equal({"John", "Doe", "jdoe@example.org"}, {CStr(good("FirstName")), CStr(good("LastName")), CStr(good("Email"))})
		Dim wrong = SingleSignOn("wrong")
		Assert.False(CBool(wrong("IsAuthenticated")))
		Assert.False(CBool(wrong("ErrorIsUnknown")))
		Assert.Equal("Invalid Credentials", CStr(wrong("ErrorMessage")))
	End Sub

	''' <summary>
	''' Without a Domain the username is the bind DN, and entryDN finds the same entry. The entry has
	''' no description, so the optional CanSignIn attribute is absent.
	''' </summary>
	Private Function SingleSignOn(password As String) As JToken
		' A unique login id tells this call's answer apart from other SingleSignOn answers.
		' Answers are polled 60 times at 500 ms, up to 30 s, and Nothing is returned if none
		' arrives.
		Dim login = "login-" & Guid.NewGuid().ToString("N")
		Dim info = JObject.FromObject(New With {.LDAPPath = "LDAP://127.0.0.1:389/ou=people,dc=example,dc=org", .Username = "uid=jdoe,ou=people,dc=example,dc=org", .Password = password,
											 .AttributeLogon = "entryDN", .AttributeFirstName = "givenName", .AttributeLastName = "sn", .AttributeEmail = "mail", .AttributeCanSignIn = "description", .LoginHubConnectionId = login})
		F.Admin("push", New JArray(info).ToString(), "method=SingleSignOn")
		For i = 1 To 60
			Dim answer = CType(F.Admin("answers", Nothing, "endpoint=SingleSignOnCallback"), JArray).FirstOrDefault(Function(a) CStr(a("Answer")("LoginHubConnectionId")) = login)
			If answer IsNot Nothing Then Return answer("Answer")("result")
			Thread.Sleep(500)
		Next
		Return Nothing
	End Function

End Class

''' <summary>
''' Jobs that leave the service changed afterwards (a token turned invalid, an update requested),
''' each class against a service and stand-in of its own.
''' </summary>
Public Class DataLoaderTokenTests
	Implements IClassFixture(Of DataLoaderFixture)

	''' <summary>
	''' This class has its own fixture because its test leaves the main token removed.
	''' </summary>
	Private ReadOnly F As DataLoaderFixture

	Public Sub New(fixture As DataLoaderFixture)
		F = fixture
	End Sub

	<Fact>
	Public Sub NoticesAnInvalidToken()
		' The connection id is read before the token is removed. After removal, LoadData must fail
		' with code 118 and that message, and the loader's hub connection must show Aborted within
		' 30 s.
		Dim connection As String = F.Admin("status", Nothing)("registrations").Last()("ConnectionId")
		F.Admin("tokens", Nothing, "remove=" & DataLoaderFixture.Token)
		Dim request As JToken = F.Admin("run", DataLoaderFixture.PgInfo(), "method=LoadData")
		Dim answer = F.WaitAnswer($"job={request("request")("JobWorkerTaskRecId")}&endpoint=ReportFailure", 60)
		Assert.Equal(118, CInt(answer("ErrorCode")))
		Assert.Equal("DataLoader security token is not valid.", CStr(answer("Message")))
		Assert.True(SpinWait.SpinUntil(Function() CBool(Enumerable.First(F.Admin("status", Nothing)("connections"), Function(c) CStr(c("Id")) = connection)("Aborted")), 30000))
	End Sub
End Class

''' <summary>
''' Has its own fixture, since an update request leaves the service changed.
''' </summary>
Public Class DataLoaderUpdateTests
	Implements IClassFixture(Of DataLoaderFixture)

	Private ReadOnly F As DataLoaderFixture

	Public Sub New(fixture As DataLoaderFixture)
		F = fixture
	End Sub

	<Fact>
	Public Sub Update_RunsTheUpdaterFromACopyOfTheService()
		Dim tmp = Path.Combine(F.WorkDir, "loader", "_tmp")
		F.Admin("push", "[]", "method=Update")
		Assert.True(SpinWait.SpinUntil(Function() F.LoaderOutput.Any(Function(l) l.StartsWith($"DataLoaderServiceUpdater stand-in ran from {tmp}{Path.DirectorySeparatorChar}")), 30000))
		For Each name In {"DataLoaderServiceCore.exe", "Global.dll", "DataLoaderServiceUpdater.exe", "settings.json"}
			Assert.True(File.Exists(Path.Combine(tmp, name)), name)
		Next
		' The updater stand-in replaces nothing and exits; the service goes on answering.
		Assert.True(CBool(F.Run("Status", DataLoaderFixture.PgInfo(), "GetStatusCallback")("IsTokenValid")))
	End Sub
End Class
