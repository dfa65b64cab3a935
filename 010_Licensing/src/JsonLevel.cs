/*
 * Builds a JsonNode tree for one named scope and tracks a cursor node. WriteValue and WriteName
 * open a new array or object node under the cursor and move into it, and WritePair adds a leaf
 * element to the cursor. MoveUp and CloseScope step back to the parent, or mark the scope empty
 * when already at the top. ToString renders from the cursor, so it shows the whole tree only once
 * the cursor is back at the first node. Because WritePair, MoveUp, CloseScope, ToString and Finish
 * dereference the cursor, WriteValue or WriteName must run first.
 */
using System;

namespace Licensing
{
	internal sealed class JsonLevel
	{
		private string name = "";

		private int state;

		private bool emptyScope = true;

		private bool formatted = true;

		private JsonNode current = null;

		private bool suppressEmpty = true;

		public static int StateValue = 0;

		public static int StateStart = 1;

		public static int StateName = 2;

		public JsonLevel(string name, bool formatted, bool suppressEmpty)
		{
			this.name = name;
			this.formatted = formatted;
			this.suppressEmpty = suppressEmpty;
			this.state = StateStart;
		}

		public string GetName()
		{
			string result = this.name;
			return result;
		}

		public bool IsEmptyScope()
		{
			bool result = this.emptyScope;
			return result;
		}

		public override string ToString()
		{
			CharBuffer buffer = new CharBuffer();
			this.current.WriteTo("", buffer, this.formatted);
			bool flag = this.suppressEmpty;
			if (flag)
			{
				// With suppressEmpty set, a rendering of exactly "[]" or "{}" becomes the empty
				// string.
				flag = (buffer.ToString().Equals("[]") || buffer.ToString().Equals("{}"));
				if (flag)
				{
					return "";
				}
			}
			return buffer.ToString();
		}

		public void Finish()
		{
			this.current.ClearChildren();
		}

		public void WriteValue(string value)
		{
			bool flag = this.current == null;
			if (flag)
			{
				this.current = new JsonNode(JsonConstants.ArrayNodeKind);
				this.state = StateStart;
			}
			else
			{
				JsonNode node = new JsonNode(JsonConstants.ArrayNodeKind);
				node.SetParent(this.current);
				this.current.AddChild(node);
				this.current = node;
			}
			this.current.SetName(value);
			this.emptyScope = false;
		}

		public void MoveUp()
		{
			bool flag = this.current.GetParent() != null;
			if (flag)
			{
				this.current = this.current.GetParent();
			}
			else
			{
				// The cursor stays on the root node; only the empty flag changes.
				this.emptyScope = true;
			}
		}

		public void WriteName(string value)
		{
			bool flag = this.current == null;
			if (flag)
			{
				this.current = new JsonNode(JsonConstants.ObjectNodeKind);
				this.state = JsonLevel.StateValue;
			}
			else
			{
				// When the cursor is the root and an array, the state switches to StateName before
				// the object child is added.
				flag = (this.current.GetParent() == null && this.current.GetNodeKind() == JsonConstants.ArrayNodeKind);
				if (flag)
				{
					this.state = JsonLevel.StateName;
				}
				JsonNode node = new JsonNode(JsonConstants.ObjectNodeKind);
				node.SetParent(this.current);
				this.current.AddChild(node);
				this.current = node;
			}
			this.current.SetName(value);
			this.emptyScope = false;
		}

		public void CloseScope()
		{
			bool flag = this.current.GetParent() != null;
			if (flag)
			{
				this.current = this.current.GetParent();
			}
			else
			{
				this.emptyScope = true;
			}
		}

		public void WritePair(string name, string value)
		{
			JsonNode node = new JsonNode(JsonConstants.ElementNodeKind, name, value);
			this.current.AddChild(node);
		}
	}
}
