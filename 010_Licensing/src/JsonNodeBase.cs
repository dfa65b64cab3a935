/*
 * Generic base for JSON tree nodes that hold a node kind, a name, a string value, a value kind, a
 * child list and an optional parent. Kind codes come from JsonConstants and are range-checked on
 * every set. The constructor copies any supplied children through the abstract CloneNode instead
 * of adopting the supplied list. GetFormattedValue turns the stored string into JSON text
 * according to the value kind.
 */
using System;

namespace Licensing
{
	internal abstract class JsonNodeBase<TNode>
	{
		public static int ElementNodeType	= JsonConstants.ElementNodeKind;
		public static int ObjectNodeType		= JsonConstants.ObjectNodeKind;
		public static int ArrayNodeType	= JsonConstants.ArrayNodeKind;
		public static int NodeTypeLimit		= JsonConstants.NodeKindLimit;

		public static int DefaultValueType		= JsonConstants.NoneValueKind;
		public static int StringValueType		= JsonConstants.StringValueKind;
		public static int NumberValueType		= JsonConstants.NumberValueKind;
		public static int BooleanValueType		= JsonConstants.BooleanValueKind;
		public static int NullValueType		= JsonConstants.NullValueKind;
		public static int ValueTypeLimit		= JsonConstants.ValueKindLimit;


		public JsonNodeBase() : this(JsonNodeBase<TNode>.ElementNodeType, null, null, JsonNodeBase<TNode>.DefaultValueType) {}
		public JsonNodeBase(int nodeKind, string name, string value, int valueType) : this(nodeKind, name, value, valueType, null) {}

		public JsonNodeBase(int nodeKind, string name, string value, int valueType, ItemList2<TNode> children) {
			this.SetNodeKind(nodeKind);
			this.SetName(name);
			this.SetValue(value);
			this.SetValueType(valueType);

			// A new list is always created, so a null children argument leaves the node with an
			// empty list.
			this.children	= new ItemList2<TNode>();

			if ( children != null ) {
				for ( int i=0; i < children.V(); i++ ) {
					TNode el	= this.CloneNode(children.n(i));
					this.children.Add(el);
				}
			}
		}

		public ItemList2<TNode> GetChildren() {
			return this.children;
		}
		public TNode GetChild(int index) {
			return this.children.n(index);
		}
		public void AddChild(TNode el) {
			this.GetChildren().Add(el);
		}
		public void ClearChildren() {
			this.GetChildren().Clear();
		}

		public void SetParent(TNode el) {
			this.parent	= el;
		}
		public TNode GetParent() {
			return this.parent;
		}

		public int GetNodeKind() {
			return this.nodeKind;
		}
		public void SetNodeKind(int kind) {
			// Valid kinds are 0 to NodeTypeLimit-1, that is element, object or array.
			if ( kind < 0 || kind >= JsonNodeBase<TNode>.NodeTypeLimit )
				throw new LogException("JsonElement Error", "Invalid JsonElement node type.");

			this.nodeKind	= kind;
		}

		public string GetName() {
			return this.name;
		}
		public void SetName(string name) {
			// A name for which qV holds is stored as the empty string.
			if ( ExpressionUtil.qV(name) )
				this.name	= "";
			else
				this.name	= name;
		}

		public string GetValue() {
			return this.value;
		}
		public string GetFormattedValue() {
			// Order matters here. NullValueType or a null value gives null before any other check,
			// so a string node with a null value prints null. An empty string prints as two quotes
			// for StringValueType or for element nodes, booleans are lowercased ("True" becomes
			// "true"), and numbers and the default kind pass through unchanged.
			if ( this.valueType == JsonNodeBase<TNode>.NullValueType || this.value == null) {
				return "null";
			}
			else if ( this.valueType == JsonNodeBase<TNode>.StringValueType && !ExpressionUtil.qV(this.value) ) {
				return ExpressionUtil.hl(this.value);
			}
			else if ( ( this.valueType == JsonNodeBase<TNode>.StringValueType || this.nodeKind == JsonNodeBase<TNode>.ElementNodeType ) && "".Equals(this.value) ) {
				return "\"\"";
			}
			else if ( this.valueType == JsonNodeBase<TNode>.BooleanValueType ) {
				return this.value.ToLower();
			}
			else{
				return this.value;
			}
		}
		public void SetValue(string value) {
			this.value	= value;
		}

		public int GetValueType() {
			return this.valueType;
		}
		public void SetValueType(int type) {
			// Accepts 0 to ValueTypeLimit-1: none, string, number, boolean or null.
			if ( type < 0 || type >= JsonNodeBase<TNode>.ValueTypeLimit ){
				throw new LogException("JsonElement Error", "Invalid JsonElement value type.");
			}

			this.valueType	= type;
		}

		public abstract TNode CloneNode(TNode node);

		private int nodeKind;
		private string name;
		private string value;
		private int valueType;
		private ItemList2<TNode> children;
		private TNode parent;
	}
}
