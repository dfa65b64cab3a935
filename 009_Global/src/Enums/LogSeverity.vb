Imports System.Runtime.Serialization

Namespace Enums

#Disable Warning IDE1006 ' Naming Styles

	''' <summary>Enumerates the different log severities that can be posted in a log entry</summary>
	Public Enum LogSeverity As Byte
		''' <summary>
		''' Values rise with severity, so comparing values orders entries by severity.
		''' </summary>
		<EnumMember()> Critical = 3
		<EnumMember()> Warning = 2
		<EnumMember()> Information = 1
		''' <summary>Errors are posted as critical entries.</summary>
		[Error] = Critical
	End Enum

#Enable Warning IDE1006 ' Naming Styles

End Namespace
