Imports System.Web.Script.Serialization
Imports System.Collections.ObjectModel


'''<summary>
'''This class can be used when deserializing from Generic JSON into a Concrete Type.
'''If the Type being deserialized into has 'object or Dynamic' properties, serialization continues but breaks on the
'''Concrete Type property with a type cast error. Register this converter on an instance of the JavaScriptSerializer 
'''before trying to do the serialization to avoid having to modify the concrete type to add 'ScriptIgnoreAttribute' to the Dynamic properties,
'''thus keeping the Concrete Type clean of JSON specific tags. A Use-Case for this could be during unit testing, when the developer wants 
'''to ignore a huge number of properties during serialization.
'''</summary>
Public Class DynamicJsonConverter
    Inherits JavaScriptConverter

    ''' <summary>
    ''' Inherits the Deserialize method of its parent class
    ''' </summary>
    ''' <param name="dictionary">The dictionary to deserialized</param>
    ''' <param name="type">The Type which is required to be converted to</param>
    ''' <param name="serializer">The JavaScriptSerializer instance</param>
    ''' <returns>object after deserialization</returns>
    Public Overrides Function Deserialize(dictionary As IDictionary(Of String, Object), type As Type, serializer As JavaScriptSerializer) As Object
        If dictionary Is Nothing Then
            Throw New ArgumentNullException("dictionary")
        End If
        ' Wraps the parsed dictionary in a DynamicJsonObject whatever the target type; only a
        ' Nothing type gives Nothing. A null dictionary throws instead of returning Nothing.
        Return If(type IsNot Nothing, New DynamicJsonObject(dictionary), Nothing)
    End Function

    ''' <summary>
    ''' Property that returns Types which the Deserialize method can deserialize to
    ''' </summary>
    Public Overrides ReadOnly Property SupportedTypes() As IEnumerable(Of Type)
        Get
            ' JavaScriptSerializer hands this converter only targets of type Object, so
            ' members with a concrete type deserialize as usual. The list is read-only and is
            ' rebuilt on each access.
            Return New ReadOnlyCollection(Of Type)(New List(Of Type)(New Type() {GetType(Object)}))
        End Get
    End Property

    ''' <summary>
    ''' Currently does not implement. Forward looking, which allows a Reference based Serialization mechanism using this API
    ''' </summary>
    ''' <param name="obj">The Dynamic object being serialized</param>
    ''' <param name="serializer">The JavaScriptSerialization instance being used</param>
    Public Overrides Function Serialize(obj As Object, serializer As JavaScriptSerializer) As IDictionary(Of String, Object)
        Throw New NotImplementedException()
    End Function
End Class
