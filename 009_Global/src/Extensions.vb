' Attaches a program-specific InternalType to DataColumn objects and reads it back, and also
' provides helpers that create typed columns and drop a DornetorId column. SetInternalType stores
' the InternalType in the column's ExtendedProperties under "InternalType" and sets the .NET
' DataType and MaxLength from it. GetInternalType returns that stored value when present and
' otherwise rebuilds one from DataType. Both Add overloads go through SetInternalType, so
' GetInternalType returns the same InternalType object they stored.
Imports System.Runtime.CompilerServices

Public Module Extensions

    <Extension()>
    Public Function ToInternalType(type As Type) As InternalType
        If type Is Nothing Then Throw New ArgumentNullException("dataType")
        Return InternalType.FromDotNet(type)
    End Function

    <Extension()>
    Public Sub SetInternalType(dataColumn As DataColumn, internalType As InternalType)
        If dataColumn Is Nothing Then Throw New ArgumentNullException("dataColumn")
        If internalType Is Nothing Then Throw New ArgumentNullException("internalType")
        ' DataType is set before MaxLength because the branch below tests the newly assigned
        ' DataType.
        dataColumn.DataType = internalType.ToDotNet
        dataColumn.ExtendedProperties("InternalType") = internalType
        ' For example, a string type with Length 50 gives MaxLength 50. A string type with Length
        ' 0, or any non-string type, gets -1, meaning no limit.
        If dataColumn.DataType Is GetType(String) AndAlso internalType.Length > 0 Then
            dataColumn.MaxLength = internalType.Length
        Else
            dataColumn.MaxLength = -1 'For schema that could have been written in previous version (previously MaxLength of -1 was extracted as a 0)
        End If
    End Sub

    <Extension()>
    Public Function GetInternalType(dataColumn As DataColumn) As InternalType
        If dataColumn Is Nothing Then Throw New ArgumentNullException("dataColumn")
        ' The indexer returns Nothing for a missing key, and TryCast gives Nothing for a value of
        ' another type. Either case falls back to deriving the type from DataType.
        Dim lInternalType = TryCast(dataColumn.ExtendedProperties("InternalType"), InternalType)
        If lInternalType Is Nothing Then
            lInternalType = InternalType.FromDotNet(dataColumn.DataType)
            If dataColumn.DataType Is GetType(String) Then
                ' For strings, the column's MaxLength becomes the length with scale 0. An
                ' unlimited column passes -1 into WithLength.
                lInternalType = lInternalType.WithLength(dataColumn.MaxLength, 0)
            End If
        End If
        Return lInternalType
    End Function

    '---------------------------------------------------------------------------------------------------------------

    <Extension()>
    Public Function Add(columns As DataColumnCollection, columnName As String, internalType As InternalType, Optional uniqueKey As Boolean = False) As DataColumn
        Dim column As New DataColumn(columnName)
        If internalType IsNot Nothing Then column.SetInternalType(internalType)
        ' UniqueKey is only a marker in ExtendedProperties; no UniqueConstraint is added to the
        ' table.
        If uniqueKey Then column.ExtendedProperties.Add("UniqueKey", True)
        columns.Add(column)
        Return column
    End Function

    <Extension()>
    Public Function Add(columns As DataColumnCollection, columnName As String, internalType As String, Optional length As Integer = 0, Optional scale As Integer = 0, Optional uniqueKey As Boolean = False) As DataColumn
        Dim column As New DataColumn(columnName)
        ' Length and scale go to the InternalType constructor as an argument array, and both
        ' default to 0.
        If internalType IsNot Nothing Then column.SetInternalType(New InternalType(internalType, New Object() {length, scale}))
        If uniqueKey Then column.ExtendedProperties.Add("UniqueKey", True)
        columns.Add(column)
        Return column
    End Function


    '---------------------------------------------------------------------------------------------------------------

    <Extension()>
    Public Sub RemoveDornetorId(pDataTable As DataTable)
        ' Does nothing when the column is absent, so calling it again after removal has no effect.
        If pDataTable.Columns.Contains("DornetorId") Then

            Dim columnDornetorId As DataColumn = pDataTable.Columns("DornetorId")
            ' Remove throws while the column is part of the primary key, so it is taken out of
            ' the key first. The remaining columns become the key: {DornetorId, Code} becomes
            ' {Code}, which must then be unique and non-null on its own.
            If pDataTable.PrimaryKey IsNot Nothing Then pDataTable.PrimaryKey = pDataTable.PrimaryKey.Except({columnDornetorId}).ToArray()
            pDataTable.Columns.Remove(columnDornetorId)
        End If
    End Sub

End Module
