Imports System.Runtime.Serialization

''' <summary>
''' Represents metadata of a database table.
''' </summary>
<DataContract>
Public Class TableMetaData

    ''' <summary>
    ''' Gets the columns of the table.
    ''' </summary>
    <DataMember>
    Public Columns As List(Of TableColumnMetaData)

End Class

''' <summary>
''' Represents metadata of a database table column.
''' </summary>
<DataContract>
Public Class TableColumnMetaData

    ''' <summary>
    ''' Gets or sets the name of the column.
    ''' </summary>
    <DataMember>
    Public ColumnName As String

    ''' <summary>
    ''' Gets or sets the data type name of the column.
    ''' </summary>
    <DataMember>
    Public DataTypeName As String

    ''' <summary>
    ''' Gets or sets the size of the column.
    ''' </summary>
    <DataMember>
    Public ColumnSize As Integer

    ''' <summary>
    ''' Gets or sets the numeric precision of the column.
    ''' </summary>
    <DataMember>
    Public NumericPrecision As Integer

    ''' <summary>
    ''' Gets or sets the numeric scale of the column.
    ''' </summary>
    <DataMember>
    Public NumericScale As Integer

End Class
