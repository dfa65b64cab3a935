' Reads from a Cassandra cluster through the Cassandra.Data ADO.NET wrapper, and delegates
' connection tests, previews and schema listings to CassandraHelper. LoadData streams the rows
' itself. It builds column metadata from the reader and maps Cassandra LocalDate and LocalTime
' values to DateTimeOffset and TimeSpan. It then prefixes each row with a 1-based row number and
' sends the rows through SendDataAsync in batches of UploadBatchSize. TestConnection, GetTables
' and GetTableColumns log only exception types other than AuthenticationException and
' DriverException, and they rethrow all of them.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports Cassandra
Imports Cassandra.Data
Imports Dornetor.Base.Public
Imports Dornetor.Enums
Imports System.Linq
Imports Dornetor.Exceptions
Imports Dornetor.Types

Namespace Dornetor.DataLoader
    Public Module DataSourceCassandra

        ' ********************************************************************************
        ' * LoadData
        ' ********************************************************************************
        Public Sub LoadData(dataLoader As DataLoader)
            ' rows is created lazily and reset to Nothing after each batch, so the check after the
            ' loop sends only a partial remainder.
            Dim rows As List(Of Object) = Nothing
            dataLoader.Result.OutputLog.NewLine($"Connect to Cassandra database '{dataLoader.DataLoadInfo.Server}'")
            Using conn As CqlConnection = CassandraHelper.GetConnection(dataLoader.DataLoadInfo)
                conn.Open()
                dataLoader.Result.OutputLog.WriteElapsedTime()

                ' initialize dataLoad
                Dim initializeParams As New InitializeDataLoadParameters()
                ' The version query is optional. Any failure is swallowed and DatabaseVersion
                ' stays Nothing, and a null scalar also leaves it Nothing through the ?. operator.
                Try
                    Using cmd As New CqlCommand() With {.CommandText = "SELECT VERSION()", .Connection = conn}
                        initializeParams.DatabaseVersion = cmd.ExecuteScalar()?.ToString()
                    End Using
                Catch ex As Exception
                End Try
                ' Execute the query
                dataLoader.Result.OutputLog.NewLine("Execute the query")
                Using cmd As New CqlCommand() With {.CommandText = dataLoader.DataLoadInfo.Query, .Connection = conn, .CommandTimeout = dataLoader.DataLoadInfo.CommandTimeout}
                    Using dr As DbDataReader = cmd.ExecuteReader()
                        dataLoader.Result.OutputLog.WriteElapsedTime()

                        Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(dr, , dataLoader.Result.OutputLog)
                        ' set InternalTypes for date and time columns to prevent problems with time zones
                        For col = 0 To dr.FieldCount - 1
                            ' The internal types are overridden before GetTableMetaData runs, so
                            ' the declared column types match the converted values written in the
                            ' row loop.
                            If dr.GetFieldType(col) Is GetType(LocalDate) Then
                                dt.Columns(col).SetInternalType(InternalType.DateTimeOffset)
                            ElseIf dr.GetFieldType(col) Is GetType(LocalTime) Then
                                dt.Columns(col).SetInternalType(InternalType.Time)
                            End If
                        Next
                        initializeParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)

                        ' Initialize the dataload
                        dataLoader.InitializeDataLoad(initializeParams)

                        Dim rowId As Long = 1
                        While dr.Read()
                            ' New Object(n) has upper bound n, so a FieldCount of 3 gives four
                            ' slots: index 0 for the row number and 1 to 3 for the columns. DB
                            ' nulls leave their slot as Nothing.
                            Dim rowData As Object() = New Object(dr.FieldCount) {}
                            rowData(0) = rowId
                            rowId += 1
                            For col = 0 To dr.FieldCount - 1
                                If Not dr.IsDBNull(col) Then
                                    If dr.GetFieldType(col) Is GetType(LocalDate) Then
                                        rowData(col + 1) = DirectCast(dr(col), LocalDate).ToDateTimeOffset()
                                    ElseIf dr.GetFieldType(col) Is GetType(LocalTime) Then
                                        Dim timeValue As LocalTime = DirectCast(dr(col), LocalTime)
                                        ' Dividing TotalNanoseconds by 1,000,000 gives
                                        ' milliseconds. For example, 1,500,000,000 ns becomes 1500
                                        ' ms, a TimeSpan of 1.5 seconds.
                                        rowData(col + 1) = TimeSpan.FromMilliseconds(timeValue.TotalNanoseconds / 1000000)
                                    Else
                                        rowData(col + 1) = dr(col)
                                    End If
                                End If
                            Next

                            If rows Is Nothing Then rows = New List(Of Object)()
                            rows.Add(rowData)
                            ' The batch size is checked right after an Add, so Count is at least
                            ' 1, and an UploadBatchSize of 0 or less never matches, leaving all
                            ' rows for the final send. MustAbort is polled only at batch
                            ' boundaries. On abort the command is cancelled and the full batch is
                            ' not sent.
                            If rows.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
                                If dataLoader.MustAbort Then
                                    cmd.Cancel()
                                    Throw New DornetorException(DornetorException.EDornetorException.Cancel)
                                End If

                                dataLoader.SendDataAsync(rows)

                                rows = Nothing
                            End If
                        End While
                    End Using
                End Using
            End Using
            ' The remainder is sent after the reader, command and connection have been disposed.
            If rows IsNot Nothing Then
                dataLoader.SendDataAsync(rows)
            End If
        End Sub

        ' ********************************************************************************
        ' * TestConnection
        ' ********************************************************************************
        Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
            Try
                CassandraHelper.TestConnection(pDataLoadInfo)
            Catch ex As AuthenticationException
                Throw
            Catch ex As DriverException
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
            ' Preview rows default to 200 when MaxRows is unset.
            Return CassandraHelper.GetDataTable(pDataLoadInfo, pDataLoadInfo.MaxRows.GetValueOrDefault(200), outputLog)
        End Function

        ' ********************************************************************************
        ' * GetTables
        ' ********************************************************************************
        Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
            Try
                Return CassandraHelper.GetTables(pDataLoadInfo)
            Catch ex As AuthenticationException
                Throw
            Catch ex As DriverException
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex)
                Throw
            End Try
        End Function

        ' ********************************************************************************
        ' * GetTableColumns
        ' ********************************************************************************
        Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
            Try
                Return CassandraHelper.GetTableColumns(pDataLoadInfo)
            Catch ex As AuthenticationException
                Throw
            Catch ex As DriverException
                Throw
            Catch ex As Exception
                Logging.Server.AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex)
                Throw
            End Try
        End Function

    End Module
End Namespace
