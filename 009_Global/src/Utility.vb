' Converts JSON text into plain .NET values and flattens nested objects into one-level
' dictionaries with dotted keys. JsonToObject walks a Newtonsoft reader token by token. It yields
' Dictionary(Of String, Object) for objects, List(Of Object) for arrays and the reader's own value
' for primitives. NestedJsonHelper first maps which keys hold nested objects into a JsonNestedNode
' tree with GetNestedNodes. FlattenObject then follows that tree and prefixes each leaf key with
' its node path. Objects reached at MAX_NODE_LEVEL are kept as JSON text instead of being
' expanded.
Imports Newtonsoft.Json

Public Module NestedJsonHelper

	''' <summary>
	''' Node level at which expansion stops: an object whose node has this level is stored as
	''' serialized JSON.
	''' </summary>
	Public Const MAX_NODE_LEVEL As Integer = 3

	''' <summary>
	''' For example, {"a":{"b":{"c":1}},"d":2} builds the nodes a at level 0 and b at level 1.
	''' Recursing into a gives the prefix "a." and recursing into b gives "a.b.", so the result is
	''' {"a.b.c":1,"d":2}. Merging a child's result throws if a key already exists.
	''' </summary>
	Public Function FlattenObject(
			ByVal data As Dictionary(Of String, Object), 
			Optional ByVal parent As JsonNestedNode = Nothing,
			Optional ByVal datatable As DataTable = Nothing) As Dictionary(Of String, Object)

		If (data Is Nothing OrElse (parent IsNot Nothing AndAlso parent.NodeLevel = MAX_NODE_LEVEL)) Then
			Return Nothing
		End If

		Dim parentPath As String = ""
		' At the top, the tree is built from the data. Deeper calls reuse the parent's Children,
		' so the tree is built only once.
		Dim nestedNodes As List(Of JsonNestedNode) = If(parent Is Nothing, GetNestedNodes(data), parent.Children)

		If (parent IsNot Nothing) Then
			parentPath = parent.GetNodePath()
			If Not String.IsNullOrEmpty(parentPath) Then parentPath &= "."
		End If

		Dim flattened As New Dictionary(Of String, Object)
		Dim currentParent As JsonNestedNode = Nothing

		For Each kvp As KeyValuePair(Of String, Object) In data

			If (nestedNodes IsNot Nothing AndAlso nestedNodes.Select(Function(node) node.NodeName).ToList().Contains(kvp.Key)) Then

				currentParent = nestedNodes.Where(Function(node) node.NodeName.Equals(kvp.Key)).First()

				Dim result As Dictionary(Of String, Object) = FlattenObject(kvp.Value, currentParent)

				' Nothing means the child's node is at MAX_NODE_LEVEL, so the whole child object
				' goes under its dotted key as compact JSON. For example, under path "a.b.c." the
				' key d becomes "a.b.c.d".
				If (result Is Nothing) Then
					flattened.Add($"{parentPath}{kvp.Key}", JsonConvert.SerializeObject(kvp.Value, Formatting.None))
				Else
					flattened = flattened.Concat(result).ToDictionary(Function(x) x.Key, Function(x) x.Value)
				End If

				' edge: delete expanded object node from table, expecting this should yield to post-promotion of array node (should result in following insert/update)
				If datatable IsNot Nothing AndAlso parent Is Nothing AndAlso datatable.Columns.Contains(currentParent.NodeName) Then
					datatable.Columns.Remove(currentParent.NodeName)
				End If

			Else

				Dim val As Object = Nothing
				' Keys whose value is null produce no entry at all.
				If kvp.Value IsNot Nothing Then

					If TypeOf (kvp.Value) Is Dictionary(Of String, Object) AndAlso parent IsNot Nothing AndAlso parent.NodeLevel = MAX_NODE_LEVEL Then
						val = JsonConvert.SerializeObject(kvp.Value, Formatting.None)
					Else
						val = kvp.Value
					End If

					Dim key As String = $"{parentPath}{kvp.Key}"
					' On this path, the first value written for a key is kept and later ones are
					' ignored.
					If Not flattened.ContainsKey(key) Then flattened.Add(key, val)

				End If

			End If
				
		Next

		Return flattened
	End Function

	''' <summary>
	''' Creates one node per key whose value is an object, numbering levels from 0 at the top, and
	''' recurses to fill each node's Children. Returns Nothing rather than an empty list when there
	''' are none, which FlattenObject tests for.
	''' </summary>
	Public Function GetNestedNodes(ByVal nodes As Dictionary(Of String, Object), Optional ByVal parentNode As JsonNestedNode = Nothing, Optional ByRef rootNode As JsonNestedNode = Nothing) As List(Of JsonNestedNode)

		' Nodes are still created one level below MAX_NODE_LEVEL; only their own children are cut
		' off here.
		If (parentNode IsNot Nothing AndAlso parentNode.NodeLevel > MAX_NODE_LEVEL) Then Return Nothing
		Dim subNodes As New List(Of JsonNestedNode)

		Dim node As JsonNestedNode = Nothing
		For Each child In nodes.Where(Function(kv) TypeOf (kv.Value) Is IDictionary(Of String, Object)).ToList()

			node = New JsonNestedNode With {
				.NodeLevel = If(parentNode IsNot Nothing, parentNode.NodeLevel + 1, 0),
				.NodeName = child.Key,
				.Parent = If(parentNode IsNot Nothing, parentNode, rootNode)
			}

			subNodes.Add(node)

			node.Children = GetNestedNodes(CType(child.Value, Dictionary(Of String, Object)), node)

		Next

		If (rootNode IsNot Nothing AndAlso rootNode.Children Is Nothing AndAlso node IsNot Nothing) Then
			rootNode.Children = New List(Of JsonNestedNode) From {node}
		End If

		Return If(subNodes.Count = 0, Nothing, subNodes)

	End Function

	''' <summary>
	''' Returns the keys whose values are JSON arrays (the List(Of Object) built by JsonToArray), or
	''' Nothing when there are none.
	''' </summary>
	Public Function GetArrayNodes(ByVal nodes As Dictionary(Of String, Object), Optional ByVal parentNode As JsonNestedNode = Nothing) As List(Of String)
		
		Dim subNodes As New List(Of String)
		For Each child In nodes.Where(Function(kv) TypeOf (kv.Value) Is IList(Of Object)).ToList()
			subNodes.Add(child.Key)
		Next

		Return If(subNodes.Count = 0, Nothing, subNodes)
	End Function

	Public Class JsonNestedNode

		Public Parent As JsonNestedNode
		Public Children As List(Of JsonNestedNode)

		Public NodeName As String
		Public NodeLevel As Integer
		Public Type As String

		''' <summary>
		''' Pushes each ancestor's name onto a stack. The stack's array comes out top first, so the
		''' outermost name leads; c under b under a gives "a.b.c".
		''' </summary>
		Public Function GetNodePath() As String
			If Parent Is Nothing Then
				Return NodeName
			Else
				Dim node As JsonNestedNode = Parent
				Dim path As New Stack()
				Do While (node IsNot Nothing)
					path.Push(node.NodeName)
					node = If(node IsNot Nothing, node.Parent, Nothing)
				Loop

				Return $"{String.Join(".", path.ToArray())}.{NodeName}"
			End If
		End Function

		Public Overrides Function ToString() As String
			Return GetNodePath()
		End Function

	End Class

End Module


Public Module JsonToObject

	''' <summary>
	''' Converts JSON text into Object.
	''' </summary>
	''' <param name="textReader">TextReader object</param>
	''' <returns>
	''' For valid JSON text, returns the document type:
	''' List(of Object) : JSON document is Array, or several JSON documents follow each other
	''' Dictionary(Of String, Object) : JSON document is Object (i.e. {})
	''' String, Double, Boolean, {null} : JSON document is primative value
	''' Returns Nothing for empty JSON
	''' </returns>
	Public Function Deserialize(ByVal textReader As System.IO.TextReader) As Object
		' SupportMultipleContent lets reading continue past the first top-level value. After each
		' value the reader rests on that value's last token, so the next Read either reaches
		' another document or returns False. Empty input leaves the token as None, which yields
		' Nothing. A lone array and several concatenated values both come back as a List.
		Using jsonReader As New Newtonsoft.Json.JsonTextReader(textReader)

			jsonReader.SupportMultipleContent = True

			jsonReader.Read()
			Dim firstObject = Deserialize(jsonReader)

			If jsonReader.Read() Then
				Dim objects As New List(Of Object)
				objects.Add(firstObject)
				Do
					objects.Add(Deserialize(jsonReader))
				Loop While jsonReader.Read()
				Return objects
			Else
				Return firstObject
			End If
		End Using
	End Function


	''' <summary>
	''' Converts JSON text into Object.
	''' </summary>
	''' <param name="json">JSON text</param>
	''' <returns>
	''' For valid JSON string, returns the document type:
	''' List(of Object) : JSON document is Array, or several JSON documents follow each other
	''' Dictionary(Of String, Object) : JSON document is Object (i.e. {})
	''' String, Double, Boolean, {null} : JSON document is primative value
	''' Returns Nothing for empty JSON
	''' </returns>
	Public Function Deserialize(ByVal json As String) As Object

		' The text is encoded as UTF-8 and read back through a StreamReader, so the TextReader
		' overload does the parsing.
		Using ms As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(json), False)
			Using sr As New System.IO.StreamReader(ms)
				Try
					Return Deserialize(sr)
				Catch ex As Newtonsoft.Json.JsonReaderException
					' Attaches the failing text to the exception under "JSON" and rethrows it with
					' its original stack.
					ex.Data.Item("JSON") = json
					Throw
				End Try
			End Using
		End Using
	End Function


	''' <summary>
	''' Expects the reader on a value's first token. Containers are consumed through their closing
	''' token, comments are skipped, and any other token returns the reader's Value, such as Long
	''' for integers or Nothing for null.
	''' </summary>
	Public Function Deserialize(ByVal jsonReader As Newtonsoft.Json.JsonTextReader) As Object
		Do

			Select Case jsonReader.TokenType
				Case Newtonsoft.Json.JsonToken.StartArray
					Return JsonToArray(jsonReader)
				Case Newtonsoft.Json.JsonToken.StartObject
					Return JsonToDictionary(jsonReader)
				Case Newtonsoft.Json.JsonToken.Comment
					If jsonReader.Read() Then
						Continue Do
					Else
						Return Nothing
					End If
				Case Else
					Return jsonReader.Value
			End Select

		Loop
	End Function

	Private Function JsonToArray(ByVal jsonReader As Newtonsoft.Json.JsonTextReader) As List(Of Object)
		Dim jsonArray = New List(Of Object)()

		' Each Read lands on the next element's first token, because Deserialize consumes nested
		' values whole. The loop stops at the closing bracket.
		Do While jsonReader.Read()
			Select Case jsonReader.TokenType
				Case Newtonsoft.Json.JsonToken.Comment
					' skip to next token
				Case Newtonsoft.Json.JsonToken.EndArray
					Return jsonArray
				Case Else
					jsonArray.Add(Deserialize(jsonReader))
			End Select
		Loop

		Return jsonArray

	End Function


	Private Function JsonToDictionary(ByVal jsonReader As Newtonsoft.Json.JsonTextReader) As Dictionary(Of String, Object)

		Dim key As String = Nothing
		Dim jsonObject = New Dictionary(Of String, Object)()

		Do While jsonReader.Read()

			Select Case jsonReader.TokenType

				Case Newtonsoft.Json.JsonToken.EndObject
					Return jsonObject

				Case Newtonsoft.Json.JsonToken.PropertyName
					' The key stays set until the next property name arrives. The value token that
					' follows is stored under it.
					key = jsonReader.Value?.ToString()


				Case Newtonsoft.Json.JsonToken.Comment
					' skip to next token

				Case Else
					If key IsNot Nothing Then
						' A repeated property name overwrites the earlier value.
						jsonObject(key) = Deserialize(jsonReader)
					Else
						Console.WriteLine("?")
					End If

			End Select
		Loop

		Return jsonObject

	End Function

End Module
