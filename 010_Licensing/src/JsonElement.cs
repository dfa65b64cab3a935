/*
 * Models a JSON tree element with a name, a string value, a value type code and a NodeList of
 * children, and serialises the tree recursively through WriteTo. The type codes are this class's
 * own StringType to ArrayType (0 to 5), not the JsonConstants kinds, so NullType here is 3.
 * WriteTo chooses brackets from the value type, from the name "Row" and from whether the first
 * child is also named "Row", so nested "Row" elements come out as arrays of arrays or as objects.
 * Name rules are enforced in both the constructor and SetName.
 */
using System;

namespace Licensing
{
	internal class JsonElement {
		public JsonElement() : this(null, null, JsonElement.NullType, (NodeList)null) {}
		public JsonElement(string name, string value, int valueType, NodeList children) {
			this.SetName(name);
			this.SetValue(value);
			this.SetValueType(valueType);

			if ( children == null ) {
				this.children	= new NodeList();
			}
			else {
				// A child list with entries needs a name. The check sits here because SetName,
				// called above while children is still null, skips its own check during
				// construction.
				if ( ExpressionUtil.qV(name) && children.g() > 0 )
					throw new LogException("JsonElement Error", "You must specify an element name.");
				this.children	= children;
			}
		}

		public string GetName() {
			return this.name;
		}
		public void SetName(string name) {
			// Once children exists, that is after construction, a name for which qV holds is
			// rejected instead of being stored as the empty string.
			if ( this.children != null && ExpressionUtil.qV(name) )
				throw new LogException("JsonElement Error", "You must specify an element name.");
			if ( ExpressionUtil.qV(name) )
				this.name	= "";
			else
				this.name	= name;
		}

		public string GetValue() {
			return this.value;
		}
		public string GetFormattedValue() {
			// String values for which qV does not hold go through hl. An empty string under
			// StringType or NullType becomes a literal pair of quotes, and anything else, numbers
			// included, is returned unchanged.
			if ( this.valueType == JsonElement.StringType && !ExpressionUtil.qV(this.value) ) {
				return ExpressionUtil.hl(this.value);
			}
			else if ( ( this.valueType == JsonElement.StringType || this.valueType == JsonElement.NullType ) && "".Equals(this.value) ) {
				return "\"\"";
			}
			else {
				return this.value;
			}
		}
		public void SetValue(string value) {
			this.value	= value;
		}

		public int GetValueType() {
			return this.valueType;
		}
		public void SetValueType(int valueType) {
			// Accepts 0 to 5 inclusive, matching StringType through ArrayType.
			if ( valueType < 0 || valueType > 5 )
				throw new LogException("JsonElement Error", "Invalid JsonElement type.");

			this.valueType	= valueType;
		}

		public NodeList GetChildren() {
			return this.children;
		}
		public JsonElement GetChild(int index) {
			return (JsonElement)this.children.g(index);
		}

		public void WriteTo(string indent, CharBuffer output, bool pretty) {
			bool hasChildren	= this.GetChildren().g() > 0;
			string newLine	= pretty ? "\r\n" : "";

			// The line break is written only when output.b() is above zero.
			if ( output.b() > 0 )
				output.cw(newLine);

			// A nameless element without children writes only its raw value, quoted for
			// StringType; GetFormattedValue is not used on this branch.
			if ( !hasChildren && ExpressionUtil.qV(this.GetName()) ) {
				output.cw(indent);
				if ( this.GetValueType() == JsonElement.StringType ) {
					output.cw("\"");
				}
				output.cw(this.GetValue());
				if ( this.GetValueType() == JsonElement.StringType ) {
					output.cw("\"");
				}
			}
			else {
				// Elements named "Row" get no key. They open with "[" when the first child is also
				// a Row, with "{" for ObjectType, and otherwise with no bracket.
				if ( this.GetName().Equals("Row") ) {
					if ( hasChildren && this.GetChild(0).GetName().Equals("Row") ) {
						output.cw(indent).cw("[");
					}
					else if ( this.GetValueType() == JsonElement.ObjectType ) {
						output.cw(indent).cw("{");
					}
					else if ( pretty ) {
						indent	= StringUtil2.b(indent, 2);
						output.l(output.b() - 2);
					}
				}
				else {
					// The key is written only when output.b() is above zero, and the name
					// "~empty~" produces an empty key.
					if ( output.b() > 0 ) {
						output.cw(indent).cw("\"");
						if ( !this.GetName().Equals("~empty~") )
							output.cw(this.GetName());
						output.cw("\":");
						if ( pretty )
							output.cw(" ");
					}

					if ( this.GetValueType() == JsonElement.ArrayType && ExpressionUtil.qV(this.value) || this.GetValueType() != JsonElement.ObjectType && hasChildren && this.GetChild(0).GetName().Equals("Row") ) {
						output.cw("[");
					}
					else if ( this.GetValueType() == JsonElement.ObjectType && ( ExpressionUtil.qV(this.GetValue()) || this.GetValue().IndexOf('{') != 0 ) || hasChildren ) {
						output.cw("{");
					}
				}

				if ( !hasChildren ) {
					if ( this.value != null )
						output.cw(this.GetFormattedValue());

					if ( this.GetValueType() == JsonElement.ArrayType && ExpressionUtil.qV(this.value) ) {
						output.cw("]");
					}
					else if ( this.GetValueType() == JsonElement.ObjectType && ( ExpressionUtil.qV(this.GetValue()) || this.GetValue().LastIndexOf('}') != this.GetValue().Length-1 ) ) {
						output.cw("}");
					}
				}
				else {
					// Children are separated by commas and, when pretty, indented two spaces
					// deeper than this element.
					for ( int i=0; i < this.GetChildren().g(); i++ ) {
						if ( i > 0 )
							output.cw(",");
						if ( !pretty )
							this.GetChild(i).WriteTo("", output, pretty);
						else
							this.GetChild(i).WriteTo(indent+"  ", output, pretty);
					}

					if ( this.GetName().Equals("Row") ) {
						if ( hasChildren && this.GetChild(0).GetName().Equals("Row") ) {
							output.cw(newLine).cw(indent).cw("]");
						}
						else if ( this.GetValueType() == JsonElement.ObjectType ) {
							output.cw(newLine).cw(indent).cw("}");
						}
					}
					else {
						// This closing test repeats the opening test above, so the two must be
						// changed together to keep the brackets paired.
						if ( this.GetValueType() == JsonElement.ArrayType && ExpressionUtil.qV(this.value) || this.GetValueType() != JsonElement.ObjectType && hasChildren && this.GetChild(0).GetName().Equals("Row") ) {
							output.cw(newLine).cw(indent).cw("]");
						}
						else if ( this.GetValueType() == JsonElement.ObjectType || hasChildren ) {
							output.cw(newLine).cw(indent).cw("}");
						}
					}
				}
			}
		}

		public static int StringType	= 0;
		public static int NumberType		= 1;
		public static int BooleanType		= 2;
		public static int NullType		= 3;
		public static int ObjectType	= 4;
		public static int ArrayType	= 5;

		private string name;
		private string value;
		private int valueType;
		private NodeList children;
	}
}
