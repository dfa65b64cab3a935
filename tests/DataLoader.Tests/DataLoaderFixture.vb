Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Npgsql
Imports Xunit

''' <summary>
''' Starts the data service stand-in and the data loader (its own Sub Main, in portable mode with a
''' settings.json pointing at the stand-in) once for all tests, and fills a table in the local
''' PostgreSQL (role and database dltest/dltest, which .ci/run creates).
''' </summary>
Public Class DataLoaderFixture
	Implements IDisposable

	Public Const Token As String = "0f8fad5b-d9cb-469f-a165-70867728950e"
	Public Const PgConnection As String = "Host=127.0.0.1;Username=dltest;Password=dltest;Database=dltest"
	Public ReadOnly Port As Integer
	Public ReadOnly WorkDir As String
	Private ReadOnly _StandIn As Process
	Private ReadOnly _Loader As Process
	''' <summary>What the service and the programs it starts print, a line each.</summary>
	Public ReadOnly LoaderOutput As New Concurrent.ConcurrentQueue(Of String)

	''' <summary>
	''' The table is rebuilt each time the fixture starts, so counts are fixed. It holds 1234 rows
	''' with ids 1 to 1234 and salary id × 10.5; id 3 gives 31.50.
	''' </summary>
	Public Sub New()
		Using cn As New NpgsqlConnection(PgConnection)
			cn.Open()
			Using cmd As New NpgsqlCommand("DROP TABLE IF EXISTS people; CREATE TABLE people (id int primary key, name text, born date, salary numeric(10,2)); INSERT INTO people SELECT g, 'person ' || g, date '1980-01-01' + g, g * 10.5 FROM generate_series(1, 1234) g;", cn)
				cmd.ExecuteNonQuery()
			End Using
		End Using

		' Walks up from the test output folder to the folder holding BackEnd.sln, which is the
		' base for every build path below.
		Dim root As String = AppDomain.CurrentDomain.BaseDirectory
		While Not File.Exists(Path.Combine(root, "BackEnd.sln"))
			root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
		End While
		Dim l As New TcpListener(IPAddress.Loopback, 0) : l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
		WorkDir = Path.Combine(Path.GetTempPath(), "dataloader-tests-" & Guid.NewGuid().ToString("N"))
		Dim loaderDir As String = Path.Combine(WorkDir, "loader")
		Dim loaderBin As String = Path.Combine(root, "001_DataLoaderServiceCore", "src", "bin", "Release", "net48")
		Directory.CreateDirectory(loaderDir)
		' The loader build is copied so that settings.json is changed only in the copy, and the
		' loader's own files, such as dataloader.log, end up under WorkDir.
		For Each f In Directory.GetFiles(loaderBin)
			File.Copy(f, Path.Combine(loaderDir, Path.GetFileName(f)))
		Next
		Dim settings As JObject = JObject.Parse(File.ReadAllText(Path.Combine(loaderDir, "settings.json")))
		settings("MasterWebServicesUrl") = $"http://127.0.0.1:{Port}/"
		settings("Token") = Token
		File.WriteAllText(Path.Combine(loaderDir, "settings.json"), settings.ToString())

		_StandIn = Start(Path.Combine(root, "stubs", "DataServiceStandIn", "bin", "Release", "net48", "DataServiceStandIn.exe"), $"{Port} ""{Path.Combine(WorkDir, "data")}"" {Token}")
		_Loader = Start(Path.Combine(loaderDir, "DataLoaderServiceCore.exe"), "", LoaderOutput)
		Dim deadline = DateTime.Now.AddSeconds(60)
		Do
			Try
				If CType(Admin("status", Nothing)("registrations"), JArray).Count > 0 Then Exit Do
			Catch ex As WebException ' the stand-in is still starting
			End Try
			If DateTime.Now > deadline Then
				Dispose()
				Throw New TimeoutException("The data loader did not register with the stand-in.")
			End If
			Thread.Sleep(500)
		Loop
	End Sub

	Private Shared Function Start(exe As String, args As String, Optional output As Concurrent.ConcurrentQueue(Of String) = Nothing) As Process
		' The working folder is the executable's own, so files it opens by relative path, such as
		' settings.json, are found.
		Dim info As New ProcessStartInfo("mono", $"""{exe}"" {args}") With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe), .RedirectStandardOutput = True}
		info.EnvironmentVariables("MONO_IOMAP") = "all"
		Dim p As Process = Process.Start(info)
		If output IsNot Nothing Then AddHandler p.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then output.Enqueue(e.Data)
		' Output is read asynchronously for every process, even without a queue, so a full pipe
		' never blocks it. Lines are kept only when a queue is given.
		p.BeginOutputReadLine()
		Return p
	End Function

	''' <summary>Calls a local admin endpoint of the stand-in and returns its JSON answer.</summary>
	Public Function Admin(what As String, body As String, Optional query As String = "") As JToken
		' A GET is sent when body is Nothing, and a POST of body otherwise. The query follows "?"
		' even when it is empty.
		Using wc As New WebClient()
			Dim url = $"http://127.0.0.1:{Port}/admin/{what}?{query}"
			Return JToken.Parse(If(body Is Nothing, wc.DownloadString(url), wc.UploadString(url, body)))
		End Using
	End Function

	''' <summary>A DataLoadInfo for the local PostgreSQL, with the given fields replaced.</summary>
	Public Shared Function PgInfo(ParamArray changes() As Object) As String
		' Changes come as name and value pairs: PgInfo("MaxRows", 3, "Table", "public.people")
		' sets both fields on top of these defaults.
		Dim info As JObject = JObject.FromObject(New With {.DataConnectionType = "postgresql", .Server = "127.0.0.1", .Port = 5432, .AuthUser = "dltest", .AuthPassword = "dltest",
														  .Database = "dltest", .Query = "SELECT * FROM people ORDER BY id", .UploadBatchSize = 500, .CommandTimeout = 60, .ConnectionTimeout = 15, .DataLoadParallelism = 1})
		For i = 0 To changes.Length - 1 Step 2
			info(CStr(changes(i))) = JToken.FromObject(changes(i + 1))
		Next
		Return info.ToString()
	End Function

	''' <summary>
	''' Pushes a hub message for a new request and waits for the loader's answer on endpoint.
	''' </summary>
	Public Function Run(method As String, info As String, endpoint As String, Optional timeoutSeconds As Integer = 60) As JObject
		Dim guid As String = Admin("run", info, "method=" & method)("guid")
		Return WaitAnswer($"request={guid}&endpoint={endpoint}", timeoutSeconds)
	End Function

	Public Function WaitAnswer(query As String, Optional timeoutSeconds As Integer = 60) As JObject
		' Answers are polled every 300 ms. The result is the newest matching answer's Answer, or
		' Nothing at the deadline, which the tests then assert against.
		Dim deadline = DateTime.Now.AddSeconds(timeoutSeconds)
		Do
			Dim answers As JArray = Admin("answers", Nothing, query)
			If answers.Count > 0 Then Return answers.Last()("Answer")
			If DateTime.Now > deadline Then Return Nothing
			Thread.Sleep(300)
		Loop
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		' Each process still running is killed. Errors are ignored, for example a process that
		' exits between the check and Kill.
		For Each p In {_Loader, _StandIn}
			Try
				If Not p.HasExited Then p.Kill()
			Catch
			End Try
		Next
	End Sub
End Class

''' <summary>
''' Classes marked Collection("dataloader") share one fixture for the whole run; classes using
''' IClassFixture get their own.
''' </summary>
<CollectionDefinition("dataloader")>
Public Class DataLoaderCollection
	Implements ICollectionFixture(Of DataLoaderFixture)
End Class
