Imports System.Runtime.Serialization

''' <summary>
''' Represents a log entry.
''' </summary>
<DataContract>
Public Class DataLoaderSystemLogEntry

    ''' <summary>
    ''' Gets or sets the date.
    ''' </summary>
    <DataMember>
    Public [Date] As String

    ''' <summary>
    ''' Gets or sets the source of the entry.
    ''' </summary>
    <DataMember>
    Public Source As String

    ''' <summary>
    ''' Gets or sets the log level.
    ''' </summary>
    <DataMember>
    Public Level As String

    ''' <summary>
    ''' Gets or sets the message.
    ''' </summary>
    <DataMember>
    Public Message As String
End Class
