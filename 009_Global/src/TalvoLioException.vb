''' <summary>
''' The exception the library and the data loader throw. Its ErrorCode is one of the codes in
''' Enums/ErrorCodes; with a code only, the message is the code itself, which the data loader
''' reads back as the exit code (IsNumeric(ex.Message)). It is a DetailedException, so callers
''' add details with From {{key, value}}.
''' </summary>
Public Class TalvoLioException : Inherits Tools.DetailedException

	Public ReadOnly Property ErrorCode As Integer

	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.New(message, innerException)
	End Sub

	''' <summary>
	''' The code is taken as Object, not Integer: with Integer, the many ("message", Nothing) calls
	''' would fit this form as well as the one above, and neither could be chosen.
	''' </summary>
	Public Sub New(ByVal message As String, ByVal errorCode As Object)
		MyBase.New(message, Nothing)
		Me.ErrorCode = CInt(errorCode)
	End Sub

	Public Sub New(ByVal errorCode As Integer, ByVal innerException As Exception)
		MyBase.New(CStr(errorCode), innerException)
		Me.ErrorCode = errorCode
	End Sub

End Class

''' <summary>
''' An error found while reading or converting the data of a data load.
''' </summary>
Public Class DataLoaderException : Inherits TalvoLioException

	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.New(message, innerException)
	End Sub

End Class

''' <summary>
''' Messages the data sources throw. Abort is the exit code of a load canceled by the user (4), so
''' the load's handler takes it as the code and reports the cancel.
''' </summary>
Public Class Messages
	Public Const Abort As String = "4"
End Class
