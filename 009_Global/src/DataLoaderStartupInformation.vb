Imports System.Runtime.Serialization

''' <summary>
''' Represents startup information received from an API caller.
''' </summary>
<DataContract>
Public Class DataLoaderStartupInformation

    ''' <summary>
    ''' Gets or sets a token that can be used to connect to this instance of Data Loader.
    ''' </summary>
    <DataMember>
    Public SecurityToken As String

    ''' <summary>
    ''' Gets or sets additional security tokens.
    ''' </summary>
    <DataMember>
    Public SecondarySecurityTokens As New List(Of String)

    ''' <summary>
    ''' Gets or sets the machine name.
    ''' </summary>
    <DataMember>
    Public MachineName As String

    ''' <summary>
    ''' Gets or sets an identifier for this machine.
    ''' </summary>
    <DataMember>
    Public MachineId As String

    ''' <summary>
    ''' Gets or sets the full name of the operating system.
    ''' </summary>
    <DataMember>
    Public OSFullName As String

    ''' <summary>
    ''' Gets or sets the platform of the operating system.
    ''' </summary>
    <DataMember>
    Public OSPlatform As String

    ''' <summary>
    ''' Gets or sets the version of the operating system.
    ''' </summary>
    <DataMember>
    Public OSVersion As String

    ''' <summary>
    ''' Gets or sets the amount of available memory.
    ''' </summary>
    <DataMember>
    Public TotalPhysicalMemory As Long

    ''' <summary>
    ''' Gets or sets the installed culture.
    ''' </summary>
    <DataMember>
    Public InstalledUICulture As String

    ''' <summary>
    ''' Gets or sets a value indicating if the operating system is 64 bits.
    ''' </summary>
    <DataMember>
    Public Is64BitOperatingSystem As Boolean

    ''' <summary>
    ''' Gets or sets the version of the data loader.
    ''' </summary>
    <DataMember>
    Public Version As String

    ''' <summary>
    ''' Gets or sets the ID of the current connection.
    ''' </summary>
    <DataMember>
    Public ConnectionId As String

    ''' <summary>
    ''' Gets or sets the IP address of the machine that has hosted the data loader.
    ''' </summary>
    <DataMember>
    Public IPAddress As String

    ''' <summary>
    ''' Gets or set the HTTP port.
    ''' </summary>
    <DataMember>
    Public HttpPort As Integer

    ''' <summary>
    ''' Gets or sets the folder where the data loader has been started.
    ''' </summary>
    <DataMember>
    Public InstallationFolder As String

    ''' <summary>
    ''' Gets or sets a value indicating if the version of the Data Loader is a portable one.
    ''' </summary>
    <DataMember>
    Public IsPortable As Boolean
End Class
