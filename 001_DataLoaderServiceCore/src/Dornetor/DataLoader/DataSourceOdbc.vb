' Reads data through System.Data.Odbc into a DataLoader and serves connection tests, previews, DSN
' listings and schema lookups. LoadData opens a connection from the DataLoadInfo connection string
' and runs the query. It derives column metadata from a first table read off the reader,
' initializes the load and then streams the same reader through LoadDataFromDataReader. DSN names
' come from the registry at LocalMachine SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources, read in the
' view that matches the process bitness. GetDataSourcesName logs every failure. TestConnection,
' GetTables and GetTableColumns rethrow OdbcException unlogged and log the rest, while PreviewData
' lets exceptions pass without logging.
Imports System.Data.Odbc
Imports Dornetor.Exceptions

Namespace Dornetor.DataLoader
Public Module DataSourceOdbc

    Public Sub LoadData(dataLoader As DataLoader)
        'Connect to your database
        dataLoader.Result.OutputLog.NewLine($"Connect to ODBC database '{dataLoader.DataLoadInfo.Server}'")
        Using conn As New OdbcConnection(dataLoader.DataLoadInfo.GetConnectionString)
            ' The timeout must be set before Open for it to apply to the connect attempt.
            conn.ConnectionTimeout = CInt(dataLoader.DataLoadInfo.ConnectionTimeout)
            conn.Open()
            dataLoader.Result.OutputLog.WriteElapsedTime()

            'Execute the query and estimate number of lines with the first execution of the query
            dataLoader.Result.OutputLog.NewLine("Execute the query")
            Using cmd As New OdbcCommand(dataLoader.DataLoadInfo.Query, conn)
                cmd.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)

                Using reader As OdbcDataReader = cmd.ExecuteReader()
                    dataLoader.Result.OutputLog.WriteElapsedTime()
                    ' The metadata table comes from the same reader that is streamed below.
                    ' InitializeDataLoad therefore receives the columns before any rows are
                    ' loaded.
                    Dim table = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result.OutputLog, getDataTypes:=True, removeRowsMax:=True, changeColumnName:=True)
                    Dim parameters = New InitializeDataLoadParameters

                    ' Only the table metadata is filled in; no database version is read on this
                    ' path.
                    parameters.TableMetaData = DataLoadHelper.GetTableMetaData(table)

                    dataLoader.InitializeDataLoad(parameters)

                    dataLoader.LoadDataFromDataReader(reader, cmd)
                End Using
            End Using
        End Using
    End Sub

    Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
        Try
            Using conn As New OdbcConnection(pDataLoadInfo.GetConnectionString)
                conn.ConnectionTimeout = CInt(pDataLoadInfo.ConnectionTimeout)
                ' Opening and then closing at once only proves the DSN or connection string is
                ' reachable. Any failure propagates to the handlers below.
                conn.Open()
                conn.Close()
            End Using
        Catch ex As OdbcException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
            Throw
        End Try
    End Sub

    Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
        Using conn As New OdbcConnection(pDataLoadInfo.GetConnectionString)
            conn.ConnectionTimeout = CInt(pDataLoadInfo.ConnectionTimeout)

            Using cmd As New OdbcCommand(pDataLoadInfo.Query, conn)
                cmd.CommandTimeout = CInt(pDataLoadInfo.CommandTimeout) 'Adapt base on the DataSource
                ' The connection is opened only after both timeouts are set. MaxRows falls back to
                ' 200 when it is unset.
                conn.Open()
                Return DataLoadHelper.GetDataTableFromCommand(cmd, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog, True, True, True, True, Nothing, True, False)
            End Using
        End Using
    End Function

    Public Function GetDataSourcesName(pDataLoadInfo As DataLoadInfo) As List(Of String)
        ' Starts empty, so the caller gets an empty list when the final "ODBC Data Sources" key
        ' does not exist.
        Dim dataSourcesName As New List(Of String)

        Dim rkData As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' A 32-bit process on 64-bit Windows reads the 32-bit registry view; every other
            ' combination requests the 64-bit view.
            If Environment.Is64BitOperatingSystem And Not Environment.Is64BitProcess Then
                rkData = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
                If rkData Is Nothing Then
                    Throw New DornetorException("LocalMachine(32) not found.")
                End If
            Else
                rkData = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                If rkData Is Nothing Then
                    Throw New DornetorException("LocalMachine(64) not found.")
                End If
            End If
            ' Each step replaces rkData with the child key and closes the parent. A missing node
            ' throws a DornetorException naming it, and that exception is logged and rethrown below.
            rkData = OpenSubKeyAndCloseParent(rkData, "SOFTWARE")
            If rkData Is Nothing Then
                Throw New DornetorException("SOFTWARE node not found.")
            End If
            rkData = OpenSubKeyAndCloseParent(rkData, "ODBC")
            If rkData Is Nothing Then
                Throw New DornetorException("ODBC node not found.")
            End If
            rkData = OpenSubKeyAndCloseParent(rkData, "ODBC.INI")
            If rkData Is Nothing Then
                Throw New DornetorException("ODBC.INI node not found.")
            End If
            rkData = OpenSubKeyAndCloseParent(rkData, "ODBC Data Sources")
            ' A missing final node is not treated as an error, unlike the parent nodes above.
            If rkData IsNot Nothing Then
                ' DSN names are the value names under this key; the values themselves are not
                ' read.
                dataSourcesName = rkData.GetValueNames().ToList()
            End If
        Catch ex As Exception
            ' Every exception is logged here, including DornetorException.
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the DSNs.", ex)
            Throw
        Finally
            ' Only the key currently held needs closing, because each parent was closed while
            ' stepping down. Close errors are swallowed so they cannot replace an exception
            ' already being thrown.
            Try
                If rkData IsNot Nothing Then
                    rkData.Close()
                End If
            Catch ex As Exception
            End Try
        End Try

        Return dataSourcesName
    End Function

    ''' <summary>
    ''' Closing the parent in Finally means it is released even when OpenSubKey throws. The caller
    ''' can therefore overwrite its only reference without leaking a key.
    ''' </summary>
    Private Function OpenSubKeyAndCloseParent(parent As Microsoft.Win32.RegistryKey, name As String) As Microsoft.Win32.RegistryKey
        Try
            ' The child key is returned still open and stays usable after its parent is closed.
            Return parent.OpenSubKey(name)
        Finally
            parent.Close()
        End Try
    End Function

    Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
        Dim tableNames As New List(Of String)
        Try
            Using conn As New OdbcConnection(pDataLoadInfo.GetConnectionString)
                Dim datatable As DataTable

                conn.Open()
                ' In the ODBC tables schema, column index 2 holds the table name. Tables with the
                ' same name in different schemas or catalogs are added once each, so duplicates
                ' can occur.
                datatable = conn.GetSchema("Tables")
                For Each row As DataRow In datatable.Rows
                    ' Field(Of String) yields Nothing for a DBNull name, and that Nothing is added
                    ' as is.
                    tableNames.Add(row.Field(Of String)(2))
                Next
            End Using

        Catch ex As OdbcException
            Throw
        Catch ex As Exception
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
            Throw
        End Try

        Return tableNames
    End Function

    Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
        GetTableColumns = New List(Of DataTableColumnInfo)

        ' The query quotes Table as a double-quoted identifier and doubles any embedded quotes.
        ' For example, my"tab becomes "my""tab".
        Try
            'Open the ODBC connection
            Using conn As New OdbcConnection(pDataLoadInfo.GetConnectionString)
                'Create the query
                Using cmd As New OdbcCommand($"SELECT * FROM ""{pDataLoadInfo.Table?.Replace("""", """""")}""", conn)
                    cmd.CommandTimeout = CInt(pDataLoadInfo.CommandTimeout)

                    'Open the connection
                    conn.Open()
                    ' Only the column layout of the returned table is used to build the
                    ' DataTableColumnInfo list.
                    GetTableColumns = DataLoadHelper.GetDataTableColumnInfo(DataLoadHelper.GetDataTableFromCommand(cmd, 0, Nothing, False, False, True, True, Nothing, True, True))
                End Using
            End Using
        Catch ex As OdbcException
            Throw
        Catch ex As Exception
            ' The message matches the other column listings so the logs read the same across data
            ' sources.
            Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
            Throw
        End Try
    End Function
End Module
End Namespace
