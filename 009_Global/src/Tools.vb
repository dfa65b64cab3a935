''' <summary>
''' Holds DetailedException, an exception that can also be used as a non-generic dictionary, plus a
''' set of enums and constant-only structures shared across the program. Every dictionary member of
''' DetailedException forwards to the exception's own Data collection, so entries added through the
''' exception and entries added through Data are the same entries. The structures in Enums only
''' group string constants, giving fixed text values for property keys, statuses, sizes, duration
''' units and application codes.
''' </summary>
Public Class Tools

	''' <summary>
	''' Implementing IDictionary lets callers attach details with ex("key") = value and enumerate
	''' them as DictionaryEntry pairs, with no separate store.
	''' </summary>
	Public Class DetailedException : Inherits Exception : Implements IDictionary
		''' <summary>
		''' innerException defaults to Nothing, so a message alone is enough.
		''' </summary>
		Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
			MyBase.New(message, innerException)
		End Sub

		Public ReadOnly Property Count() As Integer Implements ICollection.Count
			Get
				Return Data.Count
			End Get
		End Property

		Public ReadOnly Property IsFixedSize() As Boolean Implements IDictionary.IsFixedSize
			Get
				Return Data.IsFixedSize
			End Get
		End Property

		Public ReadOnly Property IsReadOnly() As Boolean Implements IDictionary.IsReadOnly
			Get
				Return Data.IsReadOnly
			End Get
		End Property

		Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
			Get
				Return Data.IsSynchronized
			End Get
		End Property

		''' <summary>
		''' As the default property, ex(key) reads and writes Data(key); setting an existing key
		''' replaces its value, while Add throws for a key already present.
		''' </summary>
		Default Public Overloads Property Item(ByVal key As Object) As Object Implements IDictionary.Item
			Get
				Return Data(key)
			End Get
			Set(ByVal value As Object)
				Data(key) = value
			End Set
		End Property

		Public ReadOnly Property Keys() As ICollection Implements IDictionary.Keys
			Get
				Return Data.Keys
			End Get
		End Property

		Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
			Get
				Return Data.SyncRoot
			End Get
		End Property

		Public ReadOnly Property Values() As ICollection Implements IDictionary.Values
			Get
				Return Data.Values
			End Get
		End Property

		Public Sub Add(ByVal key As Object, ByVal value As Object) Implements IDictionary.Add
			Data.Add(key, value)
		End Sub

		Public Sub Clear() Implements IDictionary.Clear
			Data.Clear()
		End Sub

		Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
			Data.CopyTo(array, index)
		End Sub

		Public Sub Remove(ByVal key As Object) Implements IDictionary.Remove
			Data.Remove(key)
		End Sub

		Public Function Contains(ByVal key As Object) As Boolean Implements IDictionary.Contains
			Return Data.Contains(key)
		End Function

		Public Function GetEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
			Return Data.GetEnumerator()
		End Function

		''' <summary>
		''' Kept private so callers see the public GetEnumerator, which returns
		''' IDictionaryEnumerator, while For Each through the IEnumerable interface still walks
		''' Data.
		''' </summary>
		Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Data.GetEnumerator
		End Function

	End Class

End Class

Namespace Enums

	''' <summary>
	''' Members count up from zero: Regular = 0 through Foreground_Yellow = 4.
	''' </summary>
	Public Enum FormattingOptions
		Regular
		[Error]
		Internal
		Bold
		Foreground_Yellow
		''' <summary>
		''' None shares Regular's value 0, so the two compare equal and converting 0 to text may
		''' give either name.
		''' </summary>
		None = Regular
	End Enum

	''' <summary>
	''' Each key's text equals its member name; changing a value changes the key used wherever the
	''' constant appears.
	''' </summary>
	Public Structure ColumnExtendedProperty
		Public Const Identifier As String = "Identifier"
		Public Const InternalType As String = "InternalType"
		Public Const ContainsArrays As String = "ContainsArrays"
		Public Const UniqueKey As String = "UniqueKey"
		Public Const DataTypeName As String = "DataTypeName"
		Public Const ColumnSize As String = "ColumnSize"
		Public Const NumericPrecision As String = "NumericPrecision"
		Public Const NumericScale As String = "NumericScale"
		Public Const SqlFullType As String = "SqlFullType"
	End Structure

	Public Structure LastRefreshStatus
		Public Const Succeeded As String = "succeeded"
		Public Const Failed As String = "failed"
	End Structure

	Public Structure DatabaseSize
		Public Const P1 As String = "P1"
		Public Const P2 As String = "P2"
		Public Const P4 As String = "P4"
		Public Const P6 As String = "P6"
		Public Const P11 As String = "P11"
	End Structure

	Public Structure DurationUnit
		Public Const Nanoseconds As String = "nanoseconds"
		Public Const Milliseconds As String = "milliseconds"
		Public Const Seconds As String = "seconds"
		Public Const Minutes As String = "minutes"
		Public Const Hours As String = "hours"
		Public Const Days As String = "days"
		Public Const Weeks As String = "weeks"
		Public Const Months As String = "months"
		Public Const Years As String = "years"
	End Structure

	''' <summary>
	''' All values are lowercase strings without spaces or separators.
	''' </summary>
	Public Structure ApplicationCode
		Public Const Common As String = "common"
		Public Const WebDesktop As String = "webdesktop"
		Public Const WebService As String = "webservice"
		Public Const WebServiceDL As String = "webservicedl"
		Public Const WebServiceSR As String = "webservicesr"
		Public Const Boss As String = "boss"
		Public Const Worker As String = "worker"
		Public Const Api As String = "api"
		Public Const DataLoaderWindows As String = "dataloaderwindows"
		Public Const DataLoaderUnix As String = "dataloaderunix"
		Public Const Snapshot As String = "snapshot"
		Public Const LiveLink As String = "livelink"
		Public Const SlackBot As String = "slackbot"
		Public Const IPhone As String = "iphone"
		Public Const IPad As String = "ipad"
		Public Const Android As String = "android"
	End Structure

End Namespace
