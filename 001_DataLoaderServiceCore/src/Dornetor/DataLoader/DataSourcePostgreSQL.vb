' Loads data from a PostgreSQL database into a data loader and answers the helper queries a front
' end needs. LoadData runs inside PostgreSqlHelper.ExecuteAction, which supplies the server and
' port. It opens a connection, records the server version, runs the configured query and builds
' table metadata from the reader. It then calls InitializeDataLoad once and streams numbered rows
' to the loader in batches. The other methods hand off to PostgreSqlHelper. They pass
' PostgresException through unchanged, and they log any other exception against the session before
' rethrowing it.
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Dornetor.Enums
Imports Dornetor.Exceptions
Imports Npgsql
Imports NpgsqlTypes
Imports System.Reflection
Imports System.Net.NetworkInformation
Imports System.Web
Imports System.Web.Script.Serialization

Namespace Dornetor.DataLoader
Public Module DataSourcePostgreSQL
    Public Sub LoadData(dataLoader As DataLoader)
        dataLoader.Result.OutputLog.NewLine(String.Format("Connect to PostgreSQL database '{0}'", dataLoader.DataLoadInfo.Server), FormattingOptions.None, True, False, True)
        PostgreSqlHelper.ExecuteAction(dataLoader.DataLoadInfo,
                                       Function(server, boundPort)
                                           ' The connection is opened against the server and port
                                           ' that ExecuteAction hands to this lambda, not read
                                           ' again from the load info.
                                           Using connection As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoader.DataLoadInfo, server, boundPort, False, False)
                                               connection.Open()
                                               ' Writes the elapsed time of the connect step that
                                               ' was logged just before this.
                                               dataLoader.Result.OutputLog.WriteElapsedTime(True, True, FormattingOptions.None)

                                               Try
                                                   Dim dataLoadParameters As New InitializeDataLoadParameters
                                                   Try
                                                       Using command As New npgsql.NpgsqlCommand("SELECT VERSION()", connection)
                                                           ' The null-conditional keeps DatabaseVersion as
                                                           ' Nothing when the scalar is null, instead of
                                                           ' throwing inside the swallowed block.
                                                           dataLoadParameters.DatabaseVersion = command.ExecuteScalar()?.ToString()
                                                       End Using
                                                   Catch ex As Exception
                                                       'Do nothing if we cannot get the database version, just leave the value empty
                                                   End Try

                                                   dataLoader.Result.OutputLog.NewLine("Execute the query", FormattingOptions.None, True, False, True)
                                                   Using command As NpgsqlCommand = connection.CreateCommand()
                                                       command.CommandText = dataLoader.DataLoadInfo.Query
                                                       ' CommandTimeout is in seconds for Npgsql, so the
                                                       ' load info's value is taken as seconds.
                                                       command.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)

                                                       Using reader As NpgsqlDataReader = command.ExecuteReader(CommandBehavior.Default)
                                                           dataLoader.Result.OutputLog.WriteElapsedTime(True, True, FormattingOptions.None)
                                                           ' The data table and its metadata are built from the
                                                           ' open reader before the row loop starts. That
                                                           ' metadata is what InitializeDataLoad receives.
                                                           Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result.OutputLog, True, True, True, "postgresql", True)
                                                           dataLoadParameters.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                                                           ' Runs once, before any SendDataAsync call, so the
                                                           ' loader knows the column layout before rows arrive.
                                                           dataLoader.InitializeDataLoad(dataLoadParameters)

                                                           ' Record ids start at 1 and increase by one per row
                                                           ' read, across all batches.
                                                           Dim recid As Long = 1
                                                           Dim rows As List(Of Object) = Nothing
                                                           Do While reader.Read()
                                                               ' VB array bounds are upper bounds, so this makes
                                                               ' FieldCount + 1 slots. For example, with 3 columns,
                                                               ' slot 0 holds the record id and slots 1 to 3 hold
                                                               ' the column values.
                                                               Dim row As Object() = New Object(reader.FieldCount) {}
                                                               row(0) = recid
                                                               recid += 1
                                                               For i As Integer = 0 To reader.FieldCount - 1
                                                                   ' A database null comes back as DBNull.Value, whose
                                                                   ' type matches none of the listed types, so it is
                                                                   ' stored as is.
                                                                   Dim typeOfValue As Type = reader.Item(i).GetType()
                                                                   'For these types, we take the string representation
                                                                   If (typeOfValue = GetType(NpgsqlBox) _
                                                                       Or typeOfValue = GetType(NpgsqlCircle) _
                                                                       Or typeOfValue = GetType(NpgsqlPoint) _
                                                                       Or typeOfValue = GetType(NpgsqlLSeg) _
                                                                       Or typeOfValue = GetType(NpgsqlLine) _
                                                                       Or typeOfValue = GetType(NpgsqlPath) _
                                                                       Or typeOfValue = GetType(NpgsqlPolygon) _
                                                                       Or typeOfValue = GetType(NpgsqlInet) _
                                                                       Or typeOfValue = GetType(PhysicalAddress)) Then
                                                                       ' Geometric, inet and MAC address values are stored
                                                                       ' as their string form, so later steps receive text
                                                                       ' rather than Npgsql-specific objects.
                                                                       row.SetValue(reader.Item(i).ToString(), i + 1)
                                                                   Else
                                                                       row.SetValue(reader.Item(i), i + 1)
                                                                   End If
                                                               Next

                                                               ' The list is created only when a row arrives. An
                                                               ' empty result set therefore leaves it Nothing, and
                                                               ' nothing is sent at the end.
                                                               If rows Is Nothing Then
                                                                   rows = New List(Of Object)
                                                               End If
                                                               rows.Add(row)
                                                               ' A batch is sent only when the count equals
                                                               ' UploadBatchSize exactly. For example, with a size
                                                               ' of 1000 and 2500 rows, batches go out at 1000 and
                                                               ' 2000, and the remaining 500 are sent after the
                                                               ' loop. A size of zero or less never matches, so all
                                                               ' rows go in the single final send.
                                                               If rows.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
                                                                   ' Abort is checked only at batch boundaries.
                                                                   ' Cancelling the command first asks the server to
                                                                   ' stop the query, then the exception with the cancel
                                                                   ' exit code leaves the load.
                                                                   If dataLoader.MustAbort() Then
                                                                       command.Cancel()
                                                                       Throw New DornetorException(DornetorExitCodeEnum.DornetorExitCodeCancel, Nothing)
                                                                   End If
                                                                   dataLoader.SendDataAsync(rows, False)
                                                                   ' Starts a fresh list for the next batch, so the
                                                                   ' list handed to SendDataAsync is never added to
                                                                   ' again by this loop.
                                                                   rows = Nothing
                                                               End If
                                                           Loop

                                                           ' Sends the final partial batch, which is smaller
                                                           ' than UploadBatchSize.
                                                           If rows IsNot Nothing Then
                                                               dataLoader.SendDataAsync(rows, False)
                                                           End If
                                                       End Using
                                                   End Using
                                               Finally
                                                   ' Runs on success and on any exception, including
                                                   ' the cancel exception thrown above.
                                                   connection.Close()
                                               End Try
                                           End Using
                                           ' Nothing useful is returned; all output goes through
                                           ' dataLoader.
                                           Return Nothing
                                       End Function)
    End Sub
    ''' <summary>
    ''' PostgresException is rethrown without logging, like the expected errors in TestConnection.
    ''' Any other exception is logged with the session key, then rethrown with Throw, which keeps
    ''' the original stack trace.
    ''' </summary>
    Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return PostgreSqlHelper.GetDatabases(pDataLoadInfo, False)
        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey,
                                       "An unknown error occurred while listing the databases.",
                                       ex, LogSeverityEnum.LogSeverityEnumError)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Succeeds silently when the helper raises nothing. Failures reach the caller after the same
    ''' split between PostgresException and logged exceptions.
    ''' </summary>
    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            PostgreSqlHelper.TestConnection(pDataLoadInfo, False)
        Catch ex As PostgresException
            'Forwarding exception that we expect (ex. wrong credentials, server is down, etc...) to the frontend 
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey,
                                       "An unknown error occurred while testing a connection.",
                                       ex, LogSeverityEnum.LogSeverityEnumError)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Uses at most 200 rows when MaxRows has no value. There is no catch here, so errors reach the
    ''' caller without being logged.
    ''' </summary>
    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        Return PostgreSqlHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog, False)
    End Function
    ''' <summary>
    ''' Follows the same pattern: PostgresException passes through, and any other exception is
    ''' logged before being rethrown.
    ''' </summary>
    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Try
            Return PostgreSqlHelper.GetTables(pDataLoadInfo, False)
        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey,
                                       "An unknown error occurred while listing the tables/views.",
                                       ex, LogSeverityEnum.LogSeverityEnumError)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Uses the same error handling as GetTables, with its own log message for column listing.
    ''' </summary>
    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        Try
            Return PostgreSqlHelper.GetTableColumns(pDataLoadInfo, False)
        Catch ex As PostgresException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey,
                                       "An unknown error occurred while listing the columns of a table.",
                                       ex, LogSeverityEnum.LogSeverityEnumError)
            Throw
        End Try
    End Function
End Module
End Namespace
