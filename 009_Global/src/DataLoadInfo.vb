Imports System.Data.Common
Imports System.IO
Imports System.Threading.Tasks
Imports System.Xml.Serialization
Imports MySqlConnector

#If (CSV = False) Then

Imports Devart.Data.Oracle
Imports Renci.SshNet

#End If

''' <summary>
''' Holds every setting for one data load (source type, server, credentials, SSL/SSH/proxy options,
''' source object and batch tuning) and turns them into what is needed to connect.
''' GetConnectionString picks a provider builder from DataConnectionType, copies across only the
''' fields that provider uses, and then appends any free-form ConnectionStringParameters.
''' GetImpersonator builds an Impersonator from the Impersonate fields. The fields are public and
''' are filled by the caller before either method is called; nothing is checked until a connection
''' string is built.
''' </summary>
Public Class DataLoadInfo
	Public DataCloneRecId As Integer
	Public DataCloneName As String
	Public DataConnectionRecId As Integer
	Public DataConnectionType As String
	Public ProcessMode As String


	''' <summary>
	''' Rec ID of the current Job Worker Task
	''' </summary>
	Public JobWorkerTaskRecId As Long

	Public DataLoadTable As String
	Public FilePath As String
	Public Server As String
	Public Port As UShort
	Public AuthIsWindows As Boolean

	Public AuthUser As String
	Public AuthPassword As String
	Public AuthMechanism As String
	Public AuthDatabase As String
	Public Database As String
	Public OracleConnectAs As String
	Public OracleService As String
	Public OracleUseServiceName As Boolean
	Public OdbcConnectionString As String
	Public OdbcDsn As String
	Public OdbcUseDsn As Boolean
	Public CharSet As String
	Public Compress As Boolean
	Public CommandTimeout As UShort
	''' <summary>
	''' Kept as a string and passed unchanged to the Apache Hive builder; no other provider below
	''' reads it.
	''' </summary>
	Public ConnectionLifeTime As String = "0"
	Public ConnectionTimeout As UShort
	Public ConnectionStringParameters As String
	Public ConnectionKeepAlive As UShort
	Public UseSchemaTables As Boolean
	Public Encrypt As Boolean
	Public TrustedConnection As Boolean
	Public PacketSize As UShort
	Public MultipleActiveResultSets As Boolean
	Public AsynchronousProcessing As Boolean
	Public TrimFixedChar As Boolean
	Public Unicode As Boolean
	Public UseSSL As Boolean
	Public UseSSH As Boolean
	Public UseSlaveServers As Boolean
	Public FlattenArrays As Boolean
	Public ArrayColumnToFlatten As String
	Public FlattenObjects As Boolean
	Public UseProxy As Boolean
	Public ProxyHost As String
	Public ProxyUser As String
	Public ProxyPassword As String
	Public ProxyPort As UShort
	Public SimpleQueryMode As Boolean
	Public SupportEnhancedSQL As Boolean
	Public NoCursorTimeout As Boolean
	Public ReadPreferences As String
	Public SSHAuthenticationType As String
	Public SSHCipherList As String
	Public SSHHost As String
	Public SSHHostKey As String
	Public SSHPassphrase As String
	Public SSHPassword As String
	Public SSHPort As Integer
	Public SSHPrivateKey As String
	Public SSHUser As String
	Public SSLCipherList As String
	Public SSLClientKey As String
	Public SSLClientCert As String
	Public SSLValidateServerCertificate As Boolean
	Public SSLAuthorityCert As String
	Public SSLTlsVersion As String
	Public SSLMode As String
	Public SSLClientCertPassword As String
	Public SSLClientCertSubject As String
	Public SSLClientCertType As String
	Public SSLServerCert As String
	Public SSLCertSelector As String
	Public TransportMode As String
	''' <summary>
	''' While False, GetImpersonator returns Nothing whatever the other Impersonate fields hold.
	''' </summary>
	Public Impersonate As Boolean = False
	Public ImpersonateUser As String
	Public ImpersonateDomain As String
	Public ImpersonatePassword As String
	Public Query As String
	Public Table As String
	Public View As String
	Public StoredProcedure As String
	''' <summary>
	''' Nullable, so an unset limit stays distinct from an explicit zero.
	''' </summary>
	Public MaxRows As Integer? = Nothing
	Public LDAPColumns As String

	Public LDAPFilter As String

	' Session ID for identifying and controlling this data load instance
	Public TalvoLioHubRequestId As String

	''' <summary>
	''' Gets the TalvoLio portal session key to connect to the portal as this user
	''' </summary>
	Public TalvoLioSessionKey As String
	''' <summary>
	''' Gets or sets the SignalR connection identifier to send progress report back to the user on screen
	''' </summary>
	Public SignalRConnectionId As String
	''' <summary>
	''' Gets or sets whether the data connection state must be updated following connect test operation
	''' </summary>
	Public UpdateDataConnectionState As Boolean = False
	Public DataLoadParallelism As Integer = 1
	''' <summary>
	''' Batch size for loading documents into TalvoLio staging tables
	''' </summary>
	Public UploadBatchSize As Integer = 500
	Public DetectDataTypesUsingView As Boolean = False

	''' <summary>
	''' Passing pListDatabases = True leaves out the database, catalog, keyspace or Oracle service,
	''' so the connection reaches the server without choosing a database. Hive, MongoDB, Access and
	''' ODBC ignore the flag. Types with no case, including postgresql and amazonredshift, give an
	''' empty string before the extra parameters are appended.
	''' </summary>
	Public Function GetConnectionString(Optional pListDatabases As Boolean = False) As String

		Dim lConnectionString As String = String.Empty

		Select Case DataConnectionType
			Case "apachehive1"
				Dim lConnectionStringBuilder As New Data.CData.ApacheHive.ApacheHiveConnectionStringBuilder() With {
					.Server = Me.Server,
					.Port = Me.Port.ToString(),
					.Database = Me.Database,
					.ConnectionLifeTime = Me.ConnectionLifeTime,
					.Timeout = Me.ConnectionTimeout.ToString(),
					.TransportMode = Me.TransportMode,
					.UseSSL = Me.UseSSL,
					.SupportEnhancedSQL = Me.SupportEnhancedSQL
				}
				' User and password are set only when not blank, so blank credentials leave them
				' out of the Hive string entirely.
				If (Not String.IsNullOrWhiteSpace(Me.AuthUser)) Then
					lConnectionStringBuilder.User = Me.AuthUser
				End If
				If (Not String.IsNullOrWhiteSpace(Me.AuthPassword)) Then
					lConnectionStringBuilder.Password = Me.AuthPassword
				End If
				If Me.UseSSL Then
					lConnectionStringBuilder.SSLServerCert = Me.SSLServerCert
				End If
				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "sqlserver"
				' The UShort settings are widened to Integer for the builder. PacketSize must fall
				' in the range the builder accepts (512 to 32768), or setting it throws.
				Dim lConnectionStringBuilder As New SqlClient.SqlConnectionStringBuilder() With {
					.DataSource = Me.Server,
					.IntegratedSecurity = Me.AuthIsWindows,
					.ConnectTimeout = CType(Me.ConnectionTimeout, Integer),
					.Encrypt = Me.Encrypt,
					.TrustServerCertificate = Me.TrustedConnection,
					.PacketSize = CType(Me.PacketSize, Integer),
					.MultipleActiveResultSets = Me.MultipleActiveResultSets,
					.AsynchronousProcessing = Me.AsynchronousProcessing,
					.ApplicationName = "TalvoLio DataLoader"
				}
				' With Windows authentication, no user ID or password is written, so integrated
				' security is the only login used.
				If (Me.AuthIsWindows = False) Then
					lConnectionStringBuilder.UserID = Me.AuthUser
					lConnectionStringBuilder.Password = Me.AuthPassword
				End If
				' Without an initial catalog, the login opens in the account's default database.
				If (pListDatabases = False) Then
					lConnectionStringBuilder.InitialCatalog = Me.Database
				End If
				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "oracle"
				' Direct = True makes the Devart provider connect over its own network layer
				' rather than through an installed Oracle client.
				Dim lConnectionStringBuilder As New OracleConnectionStringBuilder() With {
					.Server = Me.Server,
					.Port = Me.Port,
					.UserId = Me.AuthUser,
					.Password = Me.AuthPassword,
					.ConnectionTimeout = Me.ConnectionTimeout,
					.Direct = True
				}

				' OracleService is read either as a service name or as a SID, depending on
				' OracleUseServiceName. When listing databases, neither is set.
				If (pListDatabases = False) Then
					If Me.OracleUseServiceName Then
						lConnectionStringBuilder.ServiceName = Me.OracleService
					Else
						lConnectionStringBuilder.Sid = Me.OracleService
					End If
				End If

				' Only the exact values "SYSDBA" and "SYSOPER" change the connect mode; any other
				' text leaves the builder's default mode.
				If (Not String.IsNullOrWhiteSpace(Me.OracleConnectAs)) Then
					Select Case Me.OracleConnectAs
						Case "SYSDBA"
							lConnectionStringBuilder.ConnectMode = OracleConnectMode.SYSDBA
						Case "SYSOPER"
							lConnectionStringBuilder.ConnectMode = OracleConnectMode.SYSOPER
					End Select
				End If

				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "cassandra"
				' Server becomes the single contact point, so no other cluster nodes are listed
				' for discovery.
				Dim lConnectionStringBuilder As Cassandra.CassandraConnectionStringBuilder = New Cassandra.CassandraConnectionStringBuilder() With {.ContactPoints = New String() {Me.Server}, .Username = Me.AuthUser, .Password = Me.AuthPassword, .Port = Me.Port}
				If (pListDatabases = False) Then
					lConnectionStringBuilder.DefaultKeyspace = Me.Database
				End If
				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "mongodb"
				' FlattenArrays is written as "1" when enabled. CommandTimeout travels through
				' Other as ReplyTimeout because it has no typed property here. Readonly and a row
				' scan depth of 1000 are fixed for every MongoDB load.
				Dim lConnectionStringBuilder As New Data.CData.MongoDB.MongoDBConnectionStringBuilder() With {
					.Server = Me.Server,
					.Port = Me.Port.ToString(),
					.User = Me.AuthUser,
					.Password = Me.AuthPassword,
					.AuthDatabase = Me.AuthDatabase,
					.Database = Me.Database,
					.Timeout = CType(Me.ConnectionTimeout, Integer),
					.UseSSL = Me.UseSSL,
					.SlaveOK = Me.UseSlaveServers,
					.FlattenArrays = If(Me.FlattenArrays, "1", ""),
					.FlattenObjects = Me.FlattenObjects,
					.Readonly = True,
					.AuthMechanism = Me.AuthMechanism,
					.NoCursorTimeout = Me.NoCursorTimeout,
					.Other = $"ReplyTimeout={CommandTimeout.ToString()}",
					.RowScanDepth = 1000
				}
				' ReadPreferences is applied only when reads may go to secondary servers.
				If Me.UseSlaveServers Then
					lConnectionStringBuilder.ReadPreference = Me.ReadPreferences
				End If
				' The proxy is always configured as a SOCKS firewall, with credentials copied as
				' given.
				If Me.UseProxy Then
					lConnectionStringBuilder.FirewallType = "SOCKS"
					lConnectionStringBuilder.FirewallServer = Me.ProxyHost
					lConnectionStringBuilder.FirewallPort = CType(Me.ProxyPort, Integer)
					lConnectionStringBuilder.FirewallUser = Me.ProxyUser
					lConnectionStringBuilder.FirewallPassword = Me.ProxyPassword
				End If
				' Certificate settings are copied only when SSL is on; otherwise they are left out
				' even if filled in.
				If Me.UseSSL Then
					lConnectionStringBuilder.SSLServerCert = Me.SSLServerCert
					lConnectionStringBuilder.SSLClientCertPassword = Me.SSLClientCertPassword
					lConnectionStringBuilder.SSLClientCertSubject = Me.SSLClientCertSubject
					lConnectionStringBuilder.SSLClientCertType = Me.SSLClientCertType
					lConnectionStringBuilder.SSLClientCert = Me.SSLClientCert
				End If
				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "mysql"
				Dim lConnectionStringBuilder As New MySqlConnectionStringBuilder() With {
					.Server = Me.Server,
					.Port = Me.Port,
					.UserId = Me.AuthUser,
					.Password = Me.AuthPassword,
					.KeepAlive = Me.ConnectionKeepAlive
				}
				If (pListDatabases = False) Then
					lConnectionStringBuilder.Database = Me.Database
				End If
				lConnectionString = lConnectionStringBuilder.ConnectionString

			Case "access"
				' An Access source needs an existing file. A database password is passed through
				' the Jet-specific key only when one is set.
				If File.Exists(Me.FilePath) Then
					Dim lConnectionStringBuilder As New Global.System.Data.OleDb.OleDbConnectionStringBuilder() With {
						.Provider = "Microsoft.ACE.OLEDB.12.0",
						.DataSource = Me.FilePath
					}
					If Not (String.IsNullOrEmpty(Me.AuthPassword)) Then
						lConnectionStringBuilder("Jet OLEDB:Database Password") = Me.AuthPassword
					End If
					lConnectionString = lConnectionStringBuilder.ConnectionString
				Else

					' When a non-UNC path is missing, it is checked to see whether it points at a
					' mapped network drive, to give a clearer error. For "M:\data\db.accdb", the
					' prefix is "M:\". If no drive M exists, or M is a network drive, the
					' mapped-drive error is raised. A missing file on a local drive, or on a UNC
					' path such as "\\srv\share\db.accdb", falls through to the plain not-found
					' error. A path shorter than three characters makes Substring throw instead.
					If Not Me.FilePath.StartsWith("\\") Then
						'Seems a mapped drive.
						'Try and test it is accessible (not reliable though)
						Dim lDrive As DriveInfo = Nothing
						Dim lDrivePrefix As String = Me.FilePath.Substring(0, 3)
						Dim lFirst As Char = Me.FilePath.First()
						If (lFirst >= "a" AndAlso lFirst <= "z") OrElse (lFirst >= "A" AndAlso lFirst <= "Z") Then
							If lDrivePrefix.Substring(1, 2) = ":\" Then
								lDrive = DriveInfo.GetDrives().FirstOrDefault(Function(DriveInfo) String.Equals(DriveInfo.Name, lDrivePrefix, StringComparison.OrdinalIgnoreCase) OrElse
																   String.Equals(DriveInfo.Name, lFirst, StringComparison.OrdinalIgnoreCase))
							End If
						End If
						' lDrive is also Nothing when the path does not start with a letter
						' followed by ":\", so such paths get the mapped-drive message too.
						If lDrive Is Nothing OrElse lDrive.DriveType = DriveType.Network Then
							Throw New FileNotFoundException("Mapped drives are not accessible by this application. Prefer UNC format.", Me.FilePath)
						End If
					End If
					Throw New FileNotFoundException("The file has not been found.", Me.FilePath)
				End If

			Case "odbc"
				' With a DSN, only the DSN name is sent, for example "DSN=Sales;". Otherwise the
				' stored ODBC string is used as given.
				If (Me.OdbcUseDsn) Then
					lConnectionString = String.Format("DSN={0};", Me.OdbcDsn)
				Else
					lConnectionString = Me.OdbcConnectionString
				End If

			' These two types produce no string here, so the result is only whatever
			' ConnectionStringParameters adds.
			Case "postgresql"

			Case "amazonredshift"

		End Select

		' A separator is inserted only when neither side already supplies one. "Server=x" plus
		' "Pooling=false" becomes "Server=x;Pooling=false", while a leading ";" in the parameters
		' is kept as is. With an empty base string, the result starts with ";".
		If (Not String.IsNullOrWhiteSpace(Me.ConnectionStringParameters)) Then
			If ((Not lConnectionString.EndsWith(";")) AndAlso (Not Me.ConnectionStringParameters.StartsWith(";"))) Then
				lConnectionString = lConnectionString & ";"
			End If
			lConnectionString = lConnectionString & Me.ConnectionStringParameters
		End If

		Return lConnectionString
	End Function

	''' <summary>
	''' Returns Nothing unless Impersonate is set. The fourth argument is 2 for sqlserver
	''' connections and 9 for every other type; the same user, domain and password are passed in
	''' both cases.
	''' </summary>
	Public Function GetImpersonator() As Impersonator
		If (Me.Impersonate) Then
			If (Me.DataConnectionType = "sqlserver") Then
				Return New Impersonator(Me.ImpersonateUser, Me.ImpersonateDomain, Me.ImpersonatePassword, 2)
			Else
				Return New Impersonator(Me.ImpersonateUser, Me.ImpersonateDomain, Me.ImpersonatePassword, 9)
			End If
		Else
			Return Nothing
		End If
	End Function

End Class
