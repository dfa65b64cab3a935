Imports System.Collections.Generic
Imports System.Data
Imports Dornetor.Base.Public
Imports Npgsql
Imports Dornetor.Enums
Imports Dornetor.Exceptions
Imports Dornetor.Types

Namespace Dornetor.DataLoader
    ''' <summary>
    ''' Redshift entry points. Npgsql errors are rethrown without logging; any other exception is
    ''' logged with the session key and then rethrown.
    ''' </summary>
    Public Module DataSourceAmazonRedShift

        ' ********************************************************************************
        ' * LoadData
        ' ********************************************************************************
        Public Sub LoadData(dataLoader As DataLoader)
            ' The server name is written to the output log before connecting, so a failed
            ' connection still leaves the target visible in the log.
            dataLoader.Result.OutputLog.NewLine(String.Format("Connect to Redshift database '{0}'", dataLoader.DataLoadInfo.Server))
            ' The connection is built from the server and port that ExecuteAction passes in, not
            ' read from DataLoadInfo directly.
            PostgreSqlHelper.ExecuteAction(dataLoader.DataLoadInfo, Function(server, boundPort)
                                                                        ' The Using disposes the connection even when Open
                                                                        ' throws; Open sits before the Try block, so on that
                                                                        ' path the Finally clause never runs and disposal is
                                                                        ' the only cleanup.
                                                                        Using conn As NpgsqlConnection = PostgreSqlHelper.GetConnection(dataLoader.DataLoadInfo, server, boundPort)
                                                                            ' The connection must be open before either command
                                                                            ' below is created or executed; both commands share
                                                                            ' this one connection.
                                                                            conn.Open()
                                                                            ' Placed right after Open, this elapsed-time entry
                                                                            ' covers connecting, separately from the query
                                                                            ' timing logged once the reader is returned.
                                                                            dataLoader.Result.OutputLog.WriteElapsedTime()

                                                                            ' initialize dataLoad
                                                                            Try
                                                                                ' The parameters object is filled in two stages:
                                                                                ' first the optional version string, then the table
                                                                                ' metadata taken from the query result, and only
                                                                                ' then is it handed to InitializeDataLoad.
                                                                                Dim initializeParams As New InitializeDataLoadParameters()
                                                                                ' The version lookup has its own Try so that a
                                                                                ' failure cannot stop the load. DatabaseVersion then
                                                                                ' stays Nothing.
                                                                                Try
                                                                                    ' Redshift does not support current_setting('server_version')
                                                                                    Using cmd As New NpgsqlCommand("SELECT VERSION()", conn)
                                                                                        ' ExecuteScalar returns an Object, and CType
                                                                                        ' converts it to String; if the value cannot be
                                                                                        ' converted, such as a DBNull result, the cast
                                                                                        ' throws and the surrounding Catch swallows it like
                                                                                        ' any other lookup failure.
                                                                                        initializeParams.DatabaseVersion = CType(cmd.ExecuteScalar(), String)
                                                                                    End Using
                                                                                Catch ex As Exception
                                                                                    ' the error can be ignored, the version then stays unspecified
                                                                                End Try

                                                                                ' Execute the query
                                                                                dataLoader.Result.OutputLog.NewLine("Execute the query")
                                                                                ' The command is created from the already open
                                                                                ' connection, so it runs on the same session as the
                                                                                ' version query.
                                                                                Using cmd As NpgsqlCommand = conn.CreateCommand()
                                                                                    ' The query text comes unchanged from DataLoadInfo;
                                                                                    ' this method neither validates nor rewrites it
                                                                                    ' before execution.
                                                                                    cmd.CommandText = dataLoader.DataLoadInfo.Query
                                                                                    ' CommandTimeout is in seconds for ADO.NET commands,
                                                                                    ' and a value of 0 means no time limit.
                                                                                    cmd.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout

                                                                                    ' The reader must be open before InitializeDataLoad,
                                                                                    ' because the table metadata is derived from this
                                                                                    ' reader's result.
                                                                                    Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                                                                                        ' Logged once ExecuteReader returns, so this entry
                                                                                        ' measures the query's execution up to the point
                                                                                        ' where results become readable.
                                                                                        dataLoader.Result.OutputLog.WriteElapsedTime()
                                                                                        ' dt is used here only to derive TableMetaData for
                                                                                        ' the loader.
                                                                                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, , dataLoader.Result.OutputLog, , , , "amazonredshift")
                                                                                        ' The loader's metadata is built from the DataTable
                                                                                        ' rather than straight from the reader, so column
                                                                                        ' names and types follow what GetDataTableFromReader
                                                                                        ' produced for the "amazonredshift" source.
                                                                                        initializeParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                                                                                        ' Initialize the dataload
                                                                                        dataLoader.InitializeDataLoad(initializeParams)

                                                                                        ' load data
                                                                                        dataLoader.LoadDataFromDataReader(dr, cmd)
                                                                                    End Using
                                                                                End Using
                                                                            Finally
                                                                                ' Runs even when initialization or loading throws,
                                                                                ' so the connection is closed on every path.
                                                                                conn.Close()
                                                                            End Try
                                                                        End Using
                                                                        ' The lambda is a Function, so it must return a
                                                                        ' value; nothing is returned to the caller.
                                                                        Return Nothing
                                                                    End Function)
        End Sub

        ' ********************************************************************************
        ' * GetDatabases
        ' ********************************************************************************
        Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
            ' All the work happens in AmazonRedshiftHelper; this wrapper only decides which
            ' failures get logged before they reach the caller.
            Try
                ' The helper's list is returned as is, with no sorting or filtering applied here.
                Return AmazonRedshiftHelper.GetDatabases(pDataLoadInfo)
            Catch ne As NpgsqlException ' don't log it
                ' A bare Throw rethrows the original exception with its stack trace intact. The
                ' NpgsqlException clause must stay ahead of the general one, because Visual Basic
                ' checks Catch clauses in order and the general clause would otherwise log
                ' database errors as well.
                Throw
            Catch ex As Exception
                ' The session key on the log entry ties the server-side record to the caller's
                ' session, and the message names the operation that failed.
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the databases.", ex)
                ' The exception still propagates after logging, so callers see the same failure
                ' whether or not it was logged.
                Throw
            End Try
        End Function

        ' ********************************************************************************
        ' * TestConnection
        ' ********************************************************************************
        Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
            ' TestConnection has no return value; success is signalled only by the absence of an
            ' exception.
            Try
                ' Any failure inside the helper, whether opening the connection or anything else,
                ' surfaces here as an exception.
                AmazonRedshiftHelper.TestConnection(pDataLoadInfo)
            Catch ne As NpgsqlException ' don't log it
                ' Database-side errors such as bad credentials or an unreachable server, when
                ' raised as NpgsqlException, go to the caller unlogged.
                Throw
            Catch ex As Exception
                ' Only failures that are not NpgsqlException reach this log entry, for example
                ' errors raised while the helper prepares the connection.
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
                Throw
            End Try
        End Sub

        ' ********************************************************************************
        ' * PreviewData
        ' ********************************************************************************
        Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
            ' When MaxRows is not set, at most 200 rows are previewed.
            Return AmazonRedshiftHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
        End Function

        ' ********************************************************************************
        ' * GetTables
        ' ********************************************************************************
        Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
            ' The same catch pattern as GetDatabases is used, with a message naming tables and
            ' views.
            Try
                ' The list comes back exactly as the helper builds it, with no further processing
                ' in this wrapper.
                Return AmazonRedshiftHelper.GetTables(pDataLoadInfo)
            Catch ne As NpgsqlException ' don't log it
                ' Kept separate from the general catch so that ordinary database errors do not
                ' fill the server log.
                Throw
            Catch ex As Exception
                ' The message refers to tables and views together, since the listing that fails is
                ' a single call.
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
                Throw
            End Try
        End Function

        ' ********************************************************************************
        ' * GetTableColumns
        ' ********************************************************************************
        Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
            ' The columns returned belong to whichever table DataLoadInfo selects; this wrapper
            ' passes the whole object through without reading any of it.
            Try
                Return AmazonRedshiftHelper.GetTableColumns(pDataLoadInfo)
            Catch ne As NpgsqlException ' don't log it
                ' Like the other wrappers, NpgsqlException is rethrown without logging, so the
                ' caller must report it.
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
                ' Rethrowing after logging keeps the exception type unchanged for the caller.
                Throw
            End Try
        End Function

    End Module
End Namespace
