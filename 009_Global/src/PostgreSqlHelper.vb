Imports Npgsql

''' <summary>
''' PostgreSQL sources over Npgsql. Amazon Redshift speaks the same protocol and goes through the
''' same members with pIsRedshift set. Where UseSSH is set, every action runs through an SSH tunnel
''' to the database server.
''' </summary>
Public Module PostgreSqlHelper

	''' <summary>
	''' Calls pAction with the host and port to connect to: the data connection's own, or the local
	''' end of an SSH tunnel to it when UseSSH is set. Returns what pAction returns.
	''' </summary>
	Public Function ExecuteAction(pDataLoadInfo As DataLoadInfo, pAction As Func(Of String, Integer, Object)) As Object
		' Port 0 means no port was set, so it becomes PostgreSQL's default 5432. This is the port
		' on the database server, whether it is reached directly or at the far end of the tunnel.
		Dim lPort As Integer = If(pDataLoadInfo.Port = 0, 5432, CInt(pDataLoadInfo.Port))
		' Without SSH the action gets the configured server and port unchanged, so the connection
		' it builds goes straight to the database.
		If Not pDataLoadInfo.UseSSH Then Return pAction(pDataLoadInfo.Server, lPort)

		Dim lMethod As SSHTunnelHelper.SSHAuthenticationMethod = SSHTunnelHelper.SSHAuthenticationMethod.Password
		' The configured authentication type is parsed into lMethod without regard to case.
		[Enum].TryParse(pDataLoadInfo.SSHAuthenticationType, True, lMethod)
		' The tunnel forwards from loopback to Server:lPort as the SSH host sees them. An SSHPort
		' of 0 becomes 22. pAction runs inside the helper, and whatever it returns is passed back
		' unchanged.
		Return SSHTunnelHelper.ExecuteActionViaSSHTunnel(pAction, New SSHTunnelHelper.SSHTunnelOptions With {
			.SSHServerHost = pDataLoadInfo.SSHHost,
			.SSHPort = If(pDataLoadInfo.SSHPort = 0, 22, pDataLoadInfo.SSHPort),
			.AuthenticationMethod = lMethod,
			.User = pDataLoadInfo.SSHUser,
			.Password = pDataLoadInfo.SSHPassword,
			.PrivateKey = pDataLoadInfo.SSHPrivateKey,
			.PrivateKeyPassPhrase = pDataLoadInfo.SSHPassphrase,
			.RemoteHost = pDataLoadInfo.Server,
			.RemotePort = lPort,
			.LocalHost = "127.0.0.1",
			.LocalPort = 0
		})
	End Function

	''' <summary>
	''' Builds the connection to pServer:pPort. With pListDatabases the maintenance database is
	''' used instead of the data connection's one.
	''' </summary>
	Public Function GetConnection(pDataLoadInfo As DataLoadInfo, pServer As String, pPort As Integer, Optional pListDatabases As Boolean = False, Optional pIsRedshift As Boolean = False) As NpgsqlConnection
		' With pListDatabases, or with no Database set, the maintenance database is used: "dev"
		' for Redshift, "postgres" otherwise. For example, Database "sales" with pListDatabases
		' False stays "sales". The server certificate goes unvalidated only when SSL is on and
		' validation is off. With SSL off the mode is Disable and trust stays False.
		Dim lBuilder As New NpgsqlConnectionStringBuilder() With {
			.Host = pServer,
			.Port = pPort,
			.Username = pDataLoadInfo.AuthUser,
			.Password = pDataLoadInfo.AuthPassword,
			.Database = If(pListDatabases OrElse String.IsNullOrWhiteSpace(pDataLoadInfo.Database), If(pIsRedshift, "dev", "postgres"), pDataLoadInfo.Database),
			.CommandTimeout = pDataLoadInfo.CommandTimeout,
			.KeepAlive = pDataLoadInfo.ConnectionKeepAlive,
			.SslMode = If(pDataLoadInfo.UseSSL, SslMode.Require, SslMode.Disable),
			.TrustServerCertificate = pDataLoadInfo.UseSSL AndAlso Not pDataLoadInfo.SSLValidateServerCertificate,
			.ApplicationName = "TalvoLio DataLoader"
		}
		' A value of zero or less leaves the driver's default connect timeout in place.
		If pDataLoadInfo.ConnectionTimeout > 0 Then lBuilder.Timeout = pDataLoadInfo.ConnectionTimeout
		If pIsRedshift Then lBuilder.ServerCompatibilityMode = ServerCompatibilityMode.Redshift
		Dim lConnectionString As String = lBuilder.ConnectionString
		' Extra parameters go after the built string exactly as given. Leading semicolons are
		' trimmed first, so ";Pooling=false" and "Pooling=false" both produce a single separator.
		If Not String.IsNullOrWhiteSpace(pDataLoadInfo.ConnectionStringParameters) Then
			lConnectionString = lConnectionString & ";" & pDataLoadInfo.ConnectionStringParameters.TrimStart(";"c)
		End If
		Return New NpgsqlConnection(lConnectionString)
	End Function

	''' <summary>
	''' The listing connection is used so this works before a database is chosen. Template databases
	''' are left out.
	''' </summary>
	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo, pIsRedshift As Boolean) As List(Of String)
		Return ExecuteAction(pDataLoadInfo, Function(server, port) SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo, server, port, True, pIsRedshift),
			"SELECT datname FROM pg_database WHERE NOT datistemplate ORDER BY datname", pDataLoadInfo, Function(r) r.GetString(0), True))
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo, pIsRedshift As Boolean) As List(Of String)
		' Each name is schema and table in double quotes, with inner quotes doubled. Schema public
		' and table a"b give "public"."a""b", which can go into a query as is.
		Return ExecuteAction(pDataLoadInfo, Function(server, port) SourceHelperCommon.ReadList(GetConnection(pDataLoadInfo, server, port, False, pIsRedshift),
			"SELECT table_schema, table_name FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema') ORDER BY table_schema, table_name", pDataLoadInfo,
			Function(r) String.Format("""{0}"".""{1}""", r.GetString(0).Replace("""", """"""), r.GetString(1).Replace("""", """""")), True))
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo, pIsRedshift As Boolean) As List(Of DataTableColumnInfo)
		Return ExecuteAction(pDataLoadInfo, Function(server, port) SourceHelperCommon.GetTableColumns(GetConnection(pDataLoadInfo, server, port, False, pIsRedshift), pDataLoadInfo, True))
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo, pIsRedshift As Boolean)
		' Opening the connection proves the credentials, and reading the Tables schema collection
		' checks that the catalog can be read. The lambda returns Nothing only because
		' ExecuteAction takes a Func.
		ExecuteAction(pDataLoadInfo, Function(server, port)
										 Using cn As NpgsqlConnection = GetConnection(pDataLoadInfo, server, port, False, pIsRedshift)
											 DataLoadHelper.TryOpenConnection(cn)
											 Using cn.GetSchema("Tables")

											 End Using 'Test Permissions
										 End Using
										 Return Nothing
									 End Function)
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult, pIsRedshift As Boolean) As DataTable
		' A lambda cannot use a ByRef parameter, so the result object is captured through a local.
		' pResult itself is never reassigned here.
		Dim lResult As DataLoaderResult = pResult
		Return ExecuteAction(pDataLoadInfo, Function(server, port) SourceHelperCommon.GetDataTable(GetConnection(pDataLoadInfo, server, port, False, pIsRedshift), pDataLoadInfo, pRowCount, lResult, True))
	End Function

End Module

''' <summary>
''' Amazon Redshift sources: the PostgreSQL helper in Redshift mode (Redshift speaks PostgreSQL's
''' protocol).
''' </summary>
Public Module AmazonRedshiftHelper

	''' <summary>
	''' Each member of this module only passes True as pIsRedshift. That gives Npgsql's Redshift
	''' compatibility mode and "dev" as the maintenance database.
	''' </summary>
	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Return PostgreSqlHelper.GetDatabases(pDataLoadInfo, True)
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Return PostgreSqlHelper.GetTables(pDataLoadInfo, True)
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Return PostgreSqlHelper.GetTableColumns(pDataLoadInfo, True)
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		PostgreSqlHelper.TestConnection(pDataLoadInfo, True)
	End Sub

	Public Function GetDataTable(pDataLoadInfo As DataLoadInfo, pRowCount As Integer, ByRef pResult As DataLoaderResult) As DataTable
		Return PostgreSqlHelper.GetDataTable(pDataLoadInfo, pRowCount, pResult, True)
	End Function

End Module
