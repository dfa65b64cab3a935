Imports System.Runtime.Serialization

''' <summary>
''' Provides information about a column in a DataTable object.
''' </summary>
<DataContract>
Public Class DataTableColumnInfo

    ''' <summary>
    ''' Gets or sets the name of the column.
    ''' </summary>
    <DataMember>
    Public ColumnName As String

    ''' <summary>
    ''' Gets or sets the label of the column.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Label As String

    ''' <summary>
    ''' Gets or sets the internal data type of the column.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public InternalType As String

    ''' <summary>
    ''' Gets or sets a value indicating if this column is a primary key.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public IsPrimaryKey As Boolean

End Class
