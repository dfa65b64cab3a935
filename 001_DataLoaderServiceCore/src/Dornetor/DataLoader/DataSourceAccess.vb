' Reads a Microsoft Access database through OLE DB for the data loader: a full load, a connection
' test, a limited preview, a table list and a column list. Each method opens its own
' OleDbConnection from DataLoadInfo.GetConnectionString and disposes it before returning, so no
' connection is shared between calls. LoadData writes each step and its elapsed time to the
' result's output log, and hands column metadata to the loader before any rows. The test and
' listing methods log only unexpected exception types under the session key, and they rethrow
' every exception.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Dornetor.Enums
Imports Dornetor.Exceptions
Imports Dornetor.Types

Namespace Dornetor.DataLoader
    Public Module DataSourceAccess

        ' ********************************************************************************
        ' * LoadData
        ' ********************************************************************************
        Public Sub LoadData(dataLoader As DataLoader)
            ' Only the file name, not the full path, goes into the log.
            dataLoader.Result.OutputLog.NewLine(String.Format("Connect to Access database '{0}'", Path.GetFileName(dataLoader.DataLoadInfo.FilePath)))
            Using conn As New OleDbConnection(dataLoader.DataLoadInfo.GetConnectionString())
                conn.Open()
                dataLoader.Result.OutputLog.WriteElapsedTime()

                ' Execute the query
                dataLoader.Result.OutputLog.NewLine("Execute the query")
                Using cmd As New OleDbCommand(dataLoader.DataLoadInfo.Query, conn) With {.CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout}
                    Using dr As OleDbDataReader = cmd.ExecuteReader()
                        dataLoader.Result.OutputLog.WriteElapsedTime()
                        ' The table built from the open reader supplies the column metadata.
                        ' InitializeDataLoad receives that metadata before LoadDataFromDataReader
                        ' consumes the same reader and command.
                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, , dataLoader.Result.OutputLog)

                        ' initialize dataLoad
                        Dim initializeParams As New InitializeDataLoadParameters()
                        initializeParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
                        dataLoader.InitializeDataLoad(initializeParams)

                        ' load data
                        dataLoader.LoadDataFromDataReader(dr, cmd)
                    End Using
                End Using
            End Using
        End Sub

        ' ********************************************************************************
        ' * TestConnection
        ' ********************************************************************************
        Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
            ' FileNotFoundException and OleDbException are expected failures, such as a missing
            ' file or a provider error, so they are rethrown without logging. Any other type is
            ' logged under the session key first.
            Try
                Using conn As New OleDbConnection(pDataLoadInfo.GetConnectionString())
                    conn.Open()
                    conn.Close()
                End Using
            Catch ex As FileNotFoundException
                Throw
            Catch ex As OleDbException
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex)
                Throw
            End Try
        End Sub

        ' ********************************************************************************
        ' * PreviewData
        ' ********************************************************************************
        Public Function PreviewData(pDataLoadInfo As DataLoadInfo, outputLog As LogBuilder) As DataTable
            Using conn As New OleDbConnection(pDataLoadInfo.GetConnectionString())
                Using cmd As New OleDbCommand(pDataLoadInfo.Query, conn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
                    conn.Open()
                    ' When MaxRows has no value, the preview is capped at 200 rows. The connection
                    ' is opened only after the command exists, and returning inside both Using
                    ' blocks still disposes them.
                    Return DataLoadHelper.GetDataTableFromCommand(cmd, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
                End Using
            End Using
        End Function

        ' ********************************************************************************
        ' * GetTables
        ' ********************************************************************************
        Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
            Dim result As New List(Of String)
            Try
                Using conn As New OleDbConnection(pDataLoadInfo.GetConnectionString())
                    conn.Open()
                    ' The OLE DB Tables schema rowset holds TABLE_NAME in column 2, after catalog
                    ' and schema. Every returned row is added with no filter on table type, so any
                    ' views or system tables listed there appear too.
                    Dim dt As DataTable = conn.GetSchema("Tables")
                    For Each dataRowView As DataRow In dt.Rows
                        result.Add(dataRowView.Field(Of String)(2))
                    Next
                End Using
            Catch ex As OleDbException
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
                Throw
            End Try
            Return result
        End Function

        ' ********************************************************************************
        ' * GetTableColumns
        ' ********************************************************************************
        Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
            Dim result As New List(Of DataTableColumnInfo)
            Try
                Using conn As New OleDbConnection(pDataLoadInfo.GetConnectionString())
                    ' The table name is wrapped by StringUtils.SquareQuote before it is joined
                    ' into SELECT *. Only the column layout of the result is used, and 0 is passed
                    ' where PreviewData passes its row limit.
                    Using cmd As New OleDbCommand("SELECT * FROM " + StringUtils.SquareQuote(pDataLoadInfo.Table), conn) With {.CommandTimeout = pDataLoadInfo.CommandTimeout}
                        conn.Open()
                        result = DataLoadHelper.GetDataTableColumnInfo(DataLoadHelper.GetDataTableFromCommand(cmd, 0, Nothing, False, False, True, False, Nothing, True, True))
                    End Using
                End Using
            Catch ex As OleDbException
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
                Throw
            End Try
            Return result
        End Function

    End Module
End Namespace
