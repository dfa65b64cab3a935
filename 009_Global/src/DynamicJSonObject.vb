' Turns JSON text into objects whose members can be read by name at run time, backed by a
' string-keyed dictionary. FromString deserializes through one shared JavaScriptSerializer with
' DynamicJsonConverter registered. That serializer is created lazily on first use. Each dynamic
' member read goes through TryGetMember, which looks the name up in the dictionary. Nested
' dictionaries found there are wrapped in new DynamicJsonObject instances, and lists whose first
' element is a dictionary become lists of wrappers.
Imports System.Dynamic
Imports System.Web.Script.Serialization

''' <summary>
''' Represents a dynamic object based on javascript conversion 
''' </summary>
Public Class DynamicJsonObject
    Inherits DynamicObject

    Private Shared _Serializer As JavaScriptSerializer = Nothing
    Private Shared ReadOnly _SerializerLock As New Object()
    Private _Dictionary As IDictionary(Of String, Object)

    Public Property Dictionary As IDictionary(Of String, Object)
        Get
            Return _Dictionary
        End Get
        Set(value As IDictionary(Of String, Object))
            _Dictionary = value
        End Set
    End Property

    Default Public Property Value(key As String) As Object
        Get
            Dim obj As Object = Nothing
            ' A missing key reads as Nothing rather than throwing, while the setter adds the key
            ' or overwrites it.
            If _Dictionary.TryGetValue(key, obj) Then
                Return obj
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            _Dictionary(key) = value
        End Set
    End Property

    Public Sub New(pDictionary As IDictionary(Of String, Object))
        _Dictionary = pDictionary
    End Sub

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        ' An unknown name or a Nothing dictionary still returns True with Nothing, so dynamic
        ' access never raises a binder error for absent members.
        If Dictionary Is Nothing OrElse Not Dictionary.TryGetValue(binder.Name, result) Then
            result = Nothing
            Return True
        End If

        Dim dictionary1 As IDictionary(Of String, Object) = TryCast(result, IDictionary(Of String, Object))

        If dictionary1 IsNot Nothing Then
            result = New DynamicJsonObject(dictionary1)
            Return True
        End If

        Dim arrayList As ArrayList = TryCast(result, ArrayList)

        ' The first element's type decides how the whole list is converted, and an empty ArrayList
        ' is returned unchanged.
        If arrayList IsNot Nothing AndAlso arrayList.Count > 0 Then

            If TypeOf arrayList(0) Is IDictionary(Of String, Object) Then
                result = New List(Of Object)(From x As IDictionary(Of String, Object) In arrayList Select New DynamicJsonObject(x))
            Else
                result = New List(Of Object)(arrayList.Cast(Of Object)())
            End If
        End If

        ' Values that are neither dictionaries nor ArrayLists, such as strings or numbers, pass
        ' through as stored.
        Return True
    End Function

    ''' <summary>
    ''' Get all attributes
    ''' </summary>
    Function GetKeyValuePairs() As List(Of KeyValuePair(Of String, Object))
        If Dictionary Is Nothing Then
            Return Nothing
        End If

        Dim lst As New List(Of KeyValuePair(Of String, Object))
        ' The pairs are copied into a new list, so adding to or removing from it leaves the
        ' dictionary untouched.
        For Each _Pair In Dictionary
            lst.Add(_Pair)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Convert all elements to dictionary
    ''' </summary>
    Function ToDictionary() As IDictionary(Of String, Object)
        ' The same dictionary instance is returned, so edits through it change this object.
        Return Dictionary
    End Function

    ''' <summary>
    ''' Parses one string into an object
    ''' </summary>
    Public Shared Function FromString(str As String) As Object
        Dim serializer As JavaScriptSerializer
        ' The lock ensures only one serializer is built, and Deserialize itself runs outside the
        ' lock.
        SyncLock _SerializerLock
            If _Serializer Is Nothing Then
                ' Raising MaxJsonLength to Int32.MaxValue stops the default length limit from
                ' rejecting large inputs.
                Dim created As New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
                created.RegisterConverters(New JavaScriptConverter() {New DynamicJsonConverter()})
                _Serializer = created
            End If
            serializer = _Serializer
        End SyncLock
        Try
            Return serializer.Deserialize(str, GetType(Object))
        Catch ex As Exception
            ' Any deserialization failure is rethrown with the input string attached under the key
            ' "String".
            Throw New TalvoLioException("Error converting String to .Net object.", ex) From {
                {"String", str}}
        End Try
    End Function
End Class
