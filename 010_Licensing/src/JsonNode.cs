/*
 * Concrete node type over JsonNodeBase that adds deep cloning and a recursive JSON writer driven
 * by node kind rather than value type. Element nodes carry values, and object and array nodes
 * carry children. WriteTo writes the key, opens the bracket for the node's kind, writes each child
 * at two more spaces of indent when pretty, and then closes the bracket. Values come from the base
 * GetFormattedValue, so quoting, null and boolean casing follow the value kind set there.
 */
using System;

namespace Licensing
{
	internal class JsonNode : JsonNodeBase<JsonNode>{
		public JsonNode() : this(JsonNodeBase<JsonNode>.ElementNodeType, null, null, JsonNodeBase<JsonNode>.DefaultValueType) {}
		public JsonNode(int nodeKind) : this(nodeKind, null, null, JsonNodeBase<JsonNode>.DefaultValueType) {}
		public JsonNode(int nodeKind, string name) : this(nodeKind, name, null, JsonNodeBase<JsonNode>.DefaultValueType) {}
		public JsonNode(int nodeKind, string name, string value) : this(nodeKind, name, value, JsonNodeBase<JsonNode>.DefaultValueType) {}
		public JsonNode(int nodeKind, string name, string value, int valueType) : this(nodeKind, name, value, valueType, null) {}

		public JsonNode(int nodeKind, string name, string value, int valueType, ItemList2<JsonNode> children) : base(nodeKind, name, value, valueType, children) {}

		/// <summary>
		/// Copies kind, name, value and value type, then clones every child recursively. The copy's
		/// parent stays unset, and children are added without SetParent being called.
		/// </summary>
		public override JsonNode CloneNode(JsonNode node) {
			JsonNode el	= new JsonNode(node.GetNodeKind(), node.GetName(), node.GetValue(), node.GetValueType());

			int i=0;
			while ( i < node.GetChildren().V() ) {
				el.AddChild(this.CloneNode(node.GetChild(i)));
				i++;
			}

			return el;
		}

		public void WriteTo(string indent, CharBuffer output, bool pretty) {
			bool hasChildren		= this.GetChildren().V() > 0;
			string newLine	= pretty ? "\r\n" : "";

			if ( output.b() > 0 )
				output.cw(newLine);

			// A nameless element is written as a bare formatted value, with no key.
			if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ElementNodeType && ExpressionUtil.qV(this.GetName()) ) {
				output.cw(indent);
				output.cw(this.GetFormattedValue());
			}
			else {
				if ( output.b() > 0 ) {
					// Objects and arrays with an empty name, or whose parent is an array, are
					// written without a key. GetParent only gives an answer here if SetParent was
					// called, since AddChild does not set it.
					if ( ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ObjectNodeType || this.GetNodeKind() == JsonNodeBase<JsonNode>.ArrayNodeType ) && ( this.GetName().Length == 0 || this.GetParent() != null && this.GetParent().GetNodeKind() == JsonNodeBase<JsonNode>.ArrayNodeType ) ) {
						output.cw(indent);
					}
					else {
						output.cw(indent).cw("\"");
						if ( !this.GetName().Equals("~empty~") )
							output.cw(this.GetName());
						output.cw("\":");
						if ( pretty )
							output.cw(" ");
					}
				}

				if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ArrayNodeType ) {
					output.cw("[");
				}
				else if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ObjectNodeType ) {
					output.cw("{");
				}

				if ( !hasChildren ) {
					// A childless element always writes its formatted value. A childless object or
					// array writes its value only when it is not null, and an object value that
					// already ends in '}' suppresses the extra closing brace.
					if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ElementNodeType || this.GetValue() != null)
						output.cw(this.GetFormattedValue());

					if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ArrayNodeType && ExpressionUtil.qV(this.GetValue()) ) {
						output.cw("]");
					}
					else if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ObjectNodeType && ( ExpressionUtil.qV(this.GetValue()) || this.GetValue().LastIndexOf('}') != this.GetValue().Length-1 ) ) {
						output.cw("}");
					}
				}
				else {
					// Children are separated by commas and, when pretty, indented two spaces
					// deeper than this node.
					for ( int i=0; i < this.GetChildren().V(); i++ ) {
						if ( i > 0 )
							output.cw(",");
						if ( !pretty )
							this.GetChild(i).WriteTo("", output, pretty);
						else
							this.GetChild(i).WriteTo(indent+"  ", output, pretty);
					}

					if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ArrayNodeType ) {
						output.cw(newLine).cw(indent).cw("]");
					}
					else if ( this.GetNodeKind() == JsonNodeBase<JsonNode>.ObjectNodeType || hasChildren ) {
						output.cw(newLine).cw(indent).cw("}");
					}
				}
			}
		}
	}
}
