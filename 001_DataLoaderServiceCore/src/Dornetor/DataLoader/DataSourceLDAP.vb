Imports System.Collections.Generic
Imports System.Data
Imports System.DirectoryServices
Imports Dornetor.Enums
Imports System.Linq
Imports Dornetor.Exceptions
Imports Dornetor.Types

Namespace Dornetor.DataLoader
    Public Module DataSourceLDAP

        ' ********************************************************************************
        ' * LoadData
        ' ********************************************************************************
        Public Sub LoadData(dataLoader As DataLoader)
            dataLoader.Result.OutputLog.NewLine($"Connect to LDAP service '{dataLoader.DataLoadInfo.Server}'", , , , False)
            Using ldapEntry As DirectoryEntry = CreateLdapDirectoryEntry(dataLoader.DataLoadInfo)
                dataLoader.Result.OutputLog.NewLine("Execute the query")
                Using dirSearcher As DirectorySearcher = New DirectorySearcher(ldapEntry)
                    If Not String.IsNullOrEmpty(dataLoader.DataLoadInfo.LDAPFilter) Then
                        dirSearcher.Filter = dataLoader.DataLoadInfo.LDAPFilter
                    End If

                    If Not String.IsNullOrEmpty(dataLoader.DataLoadInfo.LDAPColumns) Then
                        ' Attribute names are separated by single spaces, so 'cn mail' loads cn
                        ' and mail. With no list, PropertiesToLoad stays empty and the search
                        ' returns all attributes.
                        For Each ldapFieldName As String In dataLoader.DataLoadInfo.LDAPColumns.Split(" "c)
                            dirSearcher.PropertiesToLoad.Add(ldapFieldName)
                        Next
                    End If

                    Dim dt As DataTable
                    ' All results are collected and converted before loading starts, and the
                    ' collection is disposed as soon as the DataTable exists.
                    Using searchResults As SearchResultCollection = dirSearcher.FindAll()
                        dt = searchResults.ToDataTable()
                    End Using
                    dataLoader.Result.OutputLog.WriteElapsedTime()

                    Dim initializeParams As InitializeDataLoadParameters = New InitializeDataLoadParameters() With {.TableMetaData = DataLoadHelper.GetTableMetaData(dt)}

                    dataLoader.InitializeDataLoad(initializeParams)

                    Dim dataRowId As Long = 1L
                    Dim rows As List(Of Object) = Nothing
                    For Each row As DataRow In dt.Rows

                        ' Add the row number in front of the row data
                        Dim rowData As Object() = New Object(row.ItemArray.Count()) {}
                        rowData(0) = dataRowId
                        dataRowId += 1
                        row.ItemArray.CopyTo(rowData, 1)

                        If rows Is Nothing Then rows = New List(Of Object)()
                        rows.Add(rowData)
                        ' A batch size of 0 or less never matches after an Add, so in that case
                        ' everything goes out in the final send. MustAbort is polled only when a
                        ' batch is full. No command needs cancelling, because the search is
                        ' already complete.
                        If rows.Count = dataLoader.DataLoadInfo.UploadBatchSize Then

                            If dataLoader.MustAbort Then
                                Throw New DornetorException(DornetorException.EDornetorException.Cancel)
                            End If

                            dataLoader.SendDataAsync(rows)

                            rows = Nothing
                        End If

                    Next
                    If rows IsNot Nothing Then dataLoader.SendDataAsync(rows)
                End Using
            End Using
        End Sub

        ' ********************************************************************************
        ' * TestConnection
        ' ********************************************************************************
        Public Sub TestConnection(pDataLoadInfo As DataLoadInfo)
            Using ldapEntry As DirectoryEntry = CreateLdapDirectoryEntry(pDataLoadInfo)
                Using dirSearcher As DirectorySearcher = New DirectorySearcher(ldapEntry)
                    ' FindOne forces a bind and a search with the configured credentials. Any
                    ' exception propagates to the caller without logging.
                    dirSearcher.FindOne()
                End Using
            End Using
        End Sub

        ' ********************************************************************************
        ' * PreviewData
        ' ********************************************************************************
        Public Function PreviewData(pDataLoadInfo As DataLoadInfo) As DataTable
            Using ldapEntry As DirectoryEntry = CreateLdapDirectoryEntry(pDataLoadInfo)
                ' SizeLimit asks the directory for at most MaxRows entries, or 200 when MaxRows
                ' has no value.
                Using dirSearcher As DirectorySearcher = New DirectorySearcher(ldapEntry) With {
                        .SizeLimit = pDataLoadInfo.MaxRows.GetValueOrDefault(200)
                        }
                    If Not String.IsNullOrEmpty(pDataLoadInfo.LDAPFilter) Then dirSearcher.Filter = pDataLoadInfo.LDAPFilter
                    If Not String.IsNullOrEmpty(pDataLoadInfo.LDAPColumns) Then
                        For Each ldapFieldName As String In pDataLoadInfo.LDAPColumns.Split(" "c)
                            dirSearcher.PropertiesToLoad.Add(ldapFieldName)
                        Next
                    End If
                    Using searchResults As SearchResultCollection = dirSearcher.FindAll()
                        Return searchResults.ToDataTable()
                    End Using
                End Using
            End Using
        End Function

        '********************************************************************************
        ' * CreateLdapDirectoryEntry
        ' ********************************************************************************
        Public Function CreateLdapDirectoryEntry(pDataLoadInfo As DataLoadInfo) As DirectoryEntry
            ' Secure authentication is always set. When AuthIsWindows is true, no user name or
            ' password is assigned, so the entry binds with the credentials of the running
            ' process.
            Dim entry As DirectoryEntry = New DirectoryEntry() With {.AuthenticationType = AuthenticationTypes.Secure}

            If Not pDataLoadInfo.AuthIsWindows Then
                entry.Username = pDataLoadInfo.AuthUser
                entry.Password = pDataLoadInfo.AuthPassword
            End If

            If Not String.IsNullOrEmpty(pDataLoadInfo.Server) Then
                If pDataLoadInfo.Server.StartsWith("ldap://", StringComparison.CurrentCultureIgnoreCase) Then pDataLoadInfo.Server = pDataLoadInfo.Server.Substring(7)
                entry.Path = "LDAP://" & pDataLoadInfo.Server
            End If

            Return entry
        End Function

    End Module
End Namespace
