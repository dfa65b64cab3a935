' Offers the same loading and browsing operations as the MySQL source, but through a generic ODBC
' driver. DoDataLoad follows the same batch-and-send flow without a version lookup.
' TestConnection, PreviewData and GetTableColumns use managed OdbcConnection objects. GetDatabases
' lists DSN names from the machine registry, and GetTables calls the native ODBC API through
' GetTablesSchema on a separate connection. Except in GetDatabases and PreviewData, OdbcException
' passes through unchanged, while other errors are logged and rethrown inside a generic message.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports DataLoaderServiceCore
Imports DataLoaderServiceCore.Logging.Server
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Odbc
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq
Imports [Global].Enums
Imports [Global]


Namespace DataLoaderServiceCore
Public Module DataSourceOdbc

	Public Function DoDataLoad(dataLoader As DataLoader) As Integer
		Try
			Dim dataldParams As New InitializeDataLoadParameters
			Dim toInsert As List(Of Object) = Nothing
			Dim dataThread As New DataHelper.ThreadedDataLoading(dataLoader.DataLoadInfo.DataLoadParallelism)
			Using odbccon As New OdbcConnection(dataLoader.DataLoadInfo.GetConnectionString()) With {.ConnectionTimeout = CInt(dataLoader.DataLoadInfo.ConnectionTimeout)}
				dataLoader.Result.OutputLog.NewLine("Connecting to your database... ", True)

				DataLoadHelper.TryOpenConnection(odbccon)
				dataLoader.Result.OutputLog.Write("OK")

				dataLoader.Result.OutputLog.NewLine("Executing your query... ", True)
				Using odbccmd As New OdbcCommand(dataLoader.DataLoadInfo.Query, odbccon) With {.CommandTimeout = CInt(dataLoader.DataLoadInfo.CommandTimeout)}

					Using reader As OdbcDataReader = odbccmd.ExecuteReader()
						dataLoader.Result.OutputLog.Write("OK")
						Dim dt As DataTable = DataLoadHelper.GetDataTableFromReader(reader, 0, dataLoader.Result)
						dataldParams.TableMetaData = DataLoadHelper.GetTableMetaData(dt)
						dataLoader.InitializeDataLoad(dataldParams)
						dataLoader.Result.OutputLog.NewLine("Copying...", True)

						Dim rowToInsert As Long = 1

						While reader.Read()
							Dim r(reader.FieldCount) As Object
							r(0) = rowToInsert
							rowToInsert += 1
							For i As Integer = 0 To reader.FieldCount - 1
								r(i + 1) = reader(i)
							Next
							If toInsert Is Nothing Then
								toInsert = New List(Of Object)()
							End If
							toInsert.Add(r)
							' Abort is checked only when a batch fills, so a cancel request can
							' wait for up to UploadBatchSize more rows to be read.
							If toInsert.Count = dataLoader.DataLoadInfo.UploadBatchSize Then
								If dataLoader.MustAbort Then
									odbccmd.Cancel()
									Throw New Exception(CStr(4))
								End If
								DataHelper.SendData(toInsert, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataThread)
								toInsert = Nothing
							End If
						End While
					End Using
				End Using
			End Using

			If toInsert IsNot Nothing Then
				DataHelper.SendData(toInsert, dataLoader.DataLoadTable, dataLoader.DataLoadInfo.TalvoLioSessionKey, dataLoader.Result, dataThread)
			End If

			dataThread.WaitUntilFinished()
			Return CInt(dataThread.RowsLoaded)
		Catch ex As Exception
			' Numeric messages are error codes and pass through unchanged. Other failures become
			' the ODBC initialization or loop codes, depending on whether DataLoadTable was set.
			If IsNumeric(ex.Message) Then Throw

			dataLoader.Result.OutputLog.NewLine("Error in loading process.", True)
			If dataLoader.DataLoadTable Is Nothing Then
				Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.ODBCDataLoadInitializationFailed), ex)
			Else
				Throw New Exception(CStr(Enums.ErrorCodes.DataLoader.ODBCDataLoadLoopFailed), ex)
			End If
		End Try
	End Function

	Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
		Try
			Using odbcCon As New OdbcConnection(pDataLoadInfo.GetConnectionString()) With {.ConnectionTimeout = CInt(pDataLoadInfo.ConnectionTimeout)}
				' Success only means that the connection opened; it is closed at once.
				DataLoadHelper.TryOpenConnection(odbcCon)
				odbcCon.Close()
			End Using
		Catch odbcEx As OdbcException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while testing a connection.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while testing the connection.", ex)
		End Try
	End Sub

	Public Function PreviewData(pDataLoadInfo As DataLoadInfo, ByRef pResult As DataLoaderResult) As DataTable
		Using odbcCon As New OdbcConnection(pDataLoadInfo.GetConnectionString()) With {.ConnectionTimeout = CInt(pDataLoadInfo.ConnectionTimeout)}
			Using mySqlCmd As New OdbcCommand(pDataLoadInfo.Query, odbcCon) With {.CommandTimeout = CInt(pDataLoadInfo.CommandTimeout)}
				DataLoadHelper.TryOpenConnection(odbcCon)
				' A null MaxRows falls back to PREVIEW_ROW_COUNT; with no Try here, any exception
				' reaches the caller as thrown.
				Return DataLoadHelper.GetDataTableFromCommand(mySqlCmd, If(pDataLoadInfo.MaxRows, PREVIEW_ROW_COUNT), pResult, True)
			End Using
		End Using
	End Function

	Public Function GetDatabases(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Dim returnValue As New List(Of String)
		Dim selectKey As Microsoft.Win32.RegistryKey = Nothing
		Try
			' A 32-bit process on a 64-bit OS reads the 32-bit registry view, which matches the
			' bitness of the process; every other case uses the 64-bit view.
			If Environment.Is64BitOperatingSystem And Not Environment.Is64BitProcess Then
				selectKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
				If selectKey Is Nothing Then
					Throw New Exception("LocalMachine(32) not found.")
				End If

			Else
				selectKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
				If selectKey Is Nothing Then
					Throw New Exception("LocalMachine(64) not found.")
				End If
			End If

			' Each step opens the child key and then closes the parent, so only one key handle is
			' held at a time. A missing node throws here and is wrapped by the catch below.
			Dim parentKey As Microsoft.Win32.RegistryKey = selectKey
			selectKey = selectKey.OpenSubKey("SOFTWARE")
			parentKey.Close()
			If selectKey Is Nothing Then
				Throw New Exception("SOFTWARE node not found.")
			End If

			parentKey = selectKey
			selectKey = selectKey.OpenSubKey("ODBC")
			parentKey.Close()
			If selectKey Is Nothing Then
				Throw New Exception("ODBC node not found.")
			End If

			parentKey = selectKey
			selectKey = selectKey.OpenSubKey("ODBC.INI")
			parentKey.Close()
			If selectKey Is Nothing Then
				Throw New Exception("ODBC.INI node not found.")
			End If

			parentKey = selectKey
			selectKey = selectKey.OpenSubKey("ODBC Data Sources")
			parentKey.Close()
			' A missing ODBC Data Sources key yields an empty list rather than an error; otherwise
			' each value name under it is returned as a DSN name.
			If selectKey IsNot Nothing Then
				returnValue = selectKey.GetValueNames().ToList()
			End If

			Return returnValue
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the DSNs.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the DSNs.", ex)
		Finally
			' Closes whichever key is still open, ignoring close errors so they cannot replace the
			' result or the original exception.
			Try
				If selectKey IsNot Nothing Then
					selectKey.Close()
				End If
			Catch ex As Exception
			End Try
		End Try
	End Function

	Public Function GetTables(pDataLoadInfo As DataLoadInfo) As List(Of String)
		Dim returnValue As New List(Of String)
		Dim dtSchema As DataTable
		Try
			Using odbcCon As New OdbcConnection(pDataLoadInfo.GetConnectionString())
				' The managed connection is opened first, but the names come from GetTablesSchema
				' over its own native connection with the same string. Column 2 of its result is
				' TABLE_NAME.
				DataLoadHelper.TryOpenConnection(odbcCon)
				dtSchema = GetTablesSchema(pDataLoadInfo.GetConnectionString())
				For Each drFolder As DataRow In dtSchema.Rows
					returnValue.Add(CStr(drFolder(2)))
				Next
			End Using
		Catch odbcEx As OdbcException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the tables/views.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the tables/views.", ex)
		End Try
		Return returnValue
	End Function

	Private Declare Ansi Function SQLAllocHandle Lib "odbc32.dll" (handleType As Short, inputHandle As IntPtr, ByRef outputHandle As IntPtr) As Short
	Private Declare Ansi Function SQLSetEnvAttr Lib "odbc32.dll" (env As IntPtr, attribute As Integer, value As IntPtr, length As Integer) As Short
	<Runtime.InteropServices.DllImport("odbc32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
	Private Function SQLDriverConnect(dbc As IntPtr, hwnd As IntPtr, inConnection As String, inLength As Short, outConnection As IntPtr, outMax As Short, ByRef outLength As Short, completion As UShort) As Short
	End Function
	<Runtime.InteropServices.DllImport("odbc32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
	Private Function SQLTables(stmt As IntPtr, catalog As String, catalogLength As Short, schema As String, schemaLength As Short, table As String, tableLength As Short, tableType As String, tableTypeLength As Short) As Short
	End Function
	Private Declare Ansi Function SQLFetch Lib "odbc32.dll" (stmt As IntPtr) As Short
	Private Declare Ansi Function SQLGetData Lib "odbc32.dll" (stmt As IntPtr, column As UShort, targetType As Short, buffer As Byte(), bufferLength As IntPtr, ByRef indicator As IntPtr) As Short
	Private Declare Ansi Function SQLDisconnect Lib "odbc32.dll" (dbc As IntPtr) As Short
	Private Declare Ansi Function SQLFreeHandle Lib "odbc32.dll" (handleType As Short, handle As IntPtr) As Short

	''' <summary>
	''' The ODBC Tables schema (TABLE_CAT, TABLE_SCHEM, TABLE_NAME, TABLE_TYPE, REMARKS) read with
	''' SQLTables, which is what OdbcConnection.GetSchema("Tables") asks the driver; Mono's
	''' GetSchema cannot run (its System.Data lacks the ODBC metadata resource).
	''' </summary>
	Private Function GetTablesSchema(pConnectionString As String) As DataTable
		' Handles start as IntPtr.Zero, so the Finally block frees only those actually allocated.
		Dim env, dbc, stmt As IntPtr
		Dim outLength As Short
		Try
			' Handles are allocated in a chain: the environment from no parent, the connection
			' from the environment, and the statement from the connection. The ODBC version
			' attribute is set on the environment before the connection handle is allocated, as
			' ODBC requires.
			SQLAllocHandle(1, IntPtr.Zero, env)
			SQLSetEnvAttr(env, 200, New IntPtr(3), 0)
			SQLAllocHandle(2, env, dbc)
			' ODBC reports success as 0 or 1, so any return code above 1 is treated as failure. No
			' window handle or output buffer is passed, so the completed connection string is not
			' returned.
			If SQLDriverConnect(dbc, IntPtr.Zero, pConnectionString, -3, IntPtr.Zero, 0, outLength, 0) > 1 Then Throw New Exception("The ODBC driver refused the connection.")
			SQLAllocHandle(3, dbc, stmt)
			' Null catalog, schema and name patterns with the type filter TABLE ask for every
			' table the driver reports.
			If SQLTables(stmt, Nothing, 0, Nothing, 0, Nothing, 0, "TABLE", -3) > 1 Then Throw New Exception("The ODBC driver could not list the tables.")
			Dim table As New DataTable("Tables")
			' The columns follow the order of the SQLTables result, so DataTable column i holds
			' result column i + 1.
			For Each name As String In {"TABLE_CAT", "TABLE_SCHEM", "TABLE_NAME", "TABLE_TYPE", "REMARKS"}
				table.Columns.Add(name, GetType(String))
			Next
			' Values longer than 4095 bytes are truncated: the indicator reports the full length
			' and Math.Min caps it, leaving the last byte for the terminator. For example, an
			' indicator of 12 decodes 12 bytes, and one of 6000 decodes 4095.
			Dim buffer(4095) As Byte
			Dim indicator As IntPtr
			' Fetching continues while SQLFetch reports success; the first other code, end of data
			' included, ends the loop.
			While SQLFetch(stmt) <= 1
				Dim row As DataRow = table.NewRow()
				For i As Integer = 0 To 4
					' A negative indicator is SQL_NULL_DATA: the cell stays DBNull.
					If SQLGetData(stmt, CUShort(i + 1), 1, buffer, New IntPtr(buffer.Length), indicator) <= 1 AndAlso indicator.ToInt64() >= 0 Then
						row(i) = Text.Encoding.UTF8.GetString(buffer, 0, CInt(Math.Min(indicator.ToInt64(), buffer.Length - 1)))
					End If
				Next
				table.Rows.Add(row)
			End While
			Return table
		Finally
			If stmt <> IntPtr.Zero Then SQLFreeHandle(3, stmt)
			' Teardown runs in reverse order of allocation, and the connection is disconnected
			' before its handle is freed.
			If dbc <> IntPtr.Zero Then SQLDisconnect(dbc) : SQLFreeHandle(2, dbc)
			If env <> IntPtr.Zero Then SQLFreeHandle(1, env)
		End Try
	End Function

	Public Function GetTableColumns(pDataLoadInfo As DataLoadInfo) As List(Of DataTableColumnInfo)
		Dim returnValue As New List(Of DataTableColumnInfo)
		Dim dtSchema As DataTable
		Try
			Using odbcCon As New OdbcConnection(pDataLoadInfo.GetConnectionString())
				' The table name is appended to the query as given. KeyInfo asks the driver for
				' key information so that the IsKey column of the schema table is filled; no rows
				' are read.
				Using odbcCmd As New OdbcCommand("SELECT * FROM " & pDataLoadInfo.Table, odbcCon) With {.CommandTimeout = CInt(pDataLoadInfo.CommandTimeout)}
					DataLoadHelper.TryOpenConnection(odbcCon)
					Using reader As OdbcDataReader = odbcCmd.ExecuteReader(CommandBehavior.KeyInfo)
						dtSchema = reader.GetSchemaTable()
						For Each drFolder As DataRow In dtSchema.Rows
							' The type comes from the .NET type name, and only String columns get
							' a length, taken from ColumnSize; for example, a String column of
							' size 50 becomes the internal type with length 50.
							Dim intType As [Global].InternalType = [Global].InternalType.FromDotNet(drFolder("DataType").ToString)
							If drFolder("DataType") Is GetType(String) Then
								intType = intType.WithLength(DirectCast(drFolder("ColumnSize"), Integer))
							End If
							' A DBNull IsKey counts as not a primary key.
							returnValue.Add(New DataTableColumnInfo With {.ColumnName = CType(drFolder("ColumnName"), String), .InternalType = intType.ToString, .IsPrimaryKey = (Not IsDBNull(drFolder("IsKey")) AndAlso Boolean.Parse(drFolder("IsKey").ToString()))})
						Next
					End Using
				End Using
			End Using
		Catch odbcEx As OdbcException
			Throw
		Catch ex As Exception
			AddLogEntry(pDataLoadInfo.TalvoLioSessionKey, "An unknown error occurred while listing the columns of a table.", ex, LogSeverity.Error)
			Throw New Exception("An unknown error occurred while listing the columns of a table.", ex)
		End Try
		Return returnValue
	End Function

End Module
End Namespace
