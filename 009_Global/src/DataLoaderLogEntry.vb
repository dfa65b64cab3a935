Imports System.Runtime.Serialization

''' <summary>
''' Represents a log entry.
''' </summary>
<DataContract>
Public Class DataLoaderLogEntry

    ''' <summary>
    ''' Gets or sets the date.
    ''' </summary>
    <DataMember>
    Public [Date] As String

    ''' <summary>
    ''' Gets or sets the name of the connector.
    ''' </summary>
    <DataMember>
    Public Name As String

    ''' <summary>
    ''' Gets or sets the type of the connector.
    ''' </summary>
    <DataMember>
    Public [Type] As String

    ''' <summary>
    ''' Gets or sets the status of the connector.
    ''' </summary>
    <DataMember>
    Public Status As String
End Class
