' Defines the lowercase string codes for the program's internal data types and groups them into
' shared arrays by kind (integers, numbers, dates, texts, money) and by status. Each of the 24
' codes appears in exactly one of Supported, Deprecated or Forbidden, so any code can be
' classified by checking those three arrays.
Imports System.Linq

Namespace Enums

	Public Structure InternalType

		Public Const [Boolean] As String = "bit"
		Public Const [Byte] As String = "byte"
		Public Const [Int16] As String = "int16"
		Public Const [Int32] As String = "int32"
		Public Const [Int64] As String = "int64"
		Public Const [Single] As String = "single"
		Public Const [Double] As String = "double"
		''' <summary>
		''' The Decimal member maps to the code "decimalstrict", not "decimal", so comparisons must
		''' use the constant rather than the member name.
		''' </summary>
		Public Const [Decimal] As String = "decimalstrict"
		Public Const [Percentage] As String = "percentage"
		Public Const Money As String = "money"
		Public Const MoneySmall As String = "moneysmall"
		Public Const [Date] As String = "date"
		Public Const DateTime As String = "datetime"
		Public Const DateTimeOld As String = "datetime_old"
		Public Const DateTimeSmall As String = "datetimesmall"
		Public Const DateTimeOffset As String = "datetimeoffset"
		Public Const Time As String = "time"
		Public Const Duration As String = "duration"
		Public Const Id As String = "id"
		Public Const Guid As String = "guid"
		Public Const Binary As String = "binary"
		Public Const VarBinary As String = "varbinary"
		Public Const TextSimple As String = "textsimple"
		Public Const Text As String = "text"

		''' <summary>
		''' Boolean and Duration count as integer kinds here, so any check built on this array or on
		''' Numbers accepts them.
		''' </summary>
		Public Shared Property Integers As String() = {InternalType.Boolean, InternalType.Byte, InternalType.Int16, InternalType.Int32, InternalType.Int64, InternalType.Duration}
		''' <summary>
		''' Built once, when the type is first used, by appending six non-integer codes to the
		''' Integers array as it is at that moment. Assigning a new Integers array later does not
		''' change Numbers.
		''' </summary>
		Public Shared Property Numbers As String() = Global.System.Linq.Enumerable.ToArray(Global.System.Linq.Enumerable.Concat(Of String)(Integers, {InternalType.MoneySmall, InternalType.Single, InternalType.Money, InternalType.Double, InternalType.Percentage, InternalType.Decimal}))
		''' <summary>
		''' Time is absent here even though it is listed in Supported.
		''' </summary>
		Public Shared Property Dates As String() = {InternalType.Date, InternalType.DateTimeSmall, InternalType.DateTimeOld, InternalType.DateTime, InternalType.DateTimeOffset}
		Public Shared Property Texts As String() = {InternalType.Guid, InternalType.Text, InternalType.TextSimple}
		Public Shared Property Moneys As String() = {InternalType.Money, InternalType.MoneySmall}

		Public Shared Property Supported As String() = {InternalType.Boolean, InternalType.Date, InternalType.DateTime, InternalType.DateTimeOffset, InternalType.Decimal, InternalType.Double, InternalType.Duration, InternalType.Guid, InternalType.Int64, InternalType.Money, _
			InternalType.Percentage, InternalType.Text, InternalType.TextSimple, InternalType.Time}
		Public Shared Property Deprecated As String() = {InternalType.Id, InternalType.Byte, InternalType.Int16, InternalType.Int32, InternalType.MoneySmall, InternalType.Single, InternalType.DateTimeSmall, InternalType.DateTimeOld}
		Public Shared Property Forbidden As String() = {InternalType.Binary, InternalType.VarBinary}

	End Structure

End Namespace
