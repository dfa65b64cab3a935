/*
 * Holds one element seen at a path: its split name, text and attribute lists, child PathNodes, and
 * a list of ElementCursor trees, of which the one at cursorIndex is active. Until Open is called,
 * text and attributes only go into the lists; afterwards they go to the active cursor, and
 * writeMode, which counts SetTopName calls since the last Open, decides whether the lists also
 * keep them.
 */
using System;
namespace Licensing {
internal class PathNode
{
	private string path;
	private string prefix;
	private string localName;
	private ColumnList<string> textValues;
	private ColumnList<string> attributeNames;
	private ColumnList<string> attributeValues;
	private ItemList2<ElementCursor> cursors;
	private int cursorIndex;
	private PathNode parentNode;
	private ItemList2<PathNode> childNodes;
	private RenameMap<string, int> childIndex;
	internal int writeMode;
	public PathNode(string path, string qualifiedName) : this(path, qualifiedName, (string) null)
	{
	}
	public PathNode(string path, string qualifiedName, string text)
	{
		this.textValues = new ColumnList<string>();
		this.attributeNames = new ColumnList<string>();
		this.attributeValues = new ColumnList<string>();
		this.cursors = new ItemList2<ElementCursor>();
		this.cursorIndex = -1;
		this.parentNode = null;
		this.childNodes = new ItemList2<PathNode>();
		this.childIndex = new RenameMap<string, int>();
		this.path = path;
		// A colon past index 0 splits the name into prefix and local name; with no colon, or one
		// at index 0 such as ':x', the prefix is empty and the whole string is the local name.
		int num = qualifiedName.IndexOf(':');
		if (num > 0)
		{
			this.prefix = StringUtil2.i(qualifiedName, 0, num);
			this.localName = StringUtil2.b(qualifiedName, num + 1);
		}
		else
		{
			this.prefix = string.Empty;
			this.localName = qualifiedName;
		}
		if (text != null)
		{
			this.textValues.Add(text);
		}
	}
	public string GetName()
	{
		string result = this.path;
		return result;
	}
	public string GetLocalName()
	{
		string result = this.localName;
		return result;
	}
	public ColumnList<string> GetTextValues()
	{
		ColumnList<string> result = this.textValues;
		return result;
	}
	public void AddText(string text)
	{
		// With a cursor open, text goes to the active cursor; the list also keeps it only when
		// writeMode is exactly 1 (one SetTopName since Open), and any other count empties the list
		// instead.
		if (this.cursorIndex >= 0)
		{
			this.cursors.n(this.cursorIndex).SetText(text);
			if (this.writeMode == 1)
			{
				this.textValues.Add(text);
			}
			else
			{
				this.ClearText();
			}
		}
		else
		{
			this.textValues.Add(text);
		}
	}
	public void ClearText()
	{
		this.textValues.Clear();
	}
	public string GetFirstText()
	{
		string result;
		// Once a cursor is open, the result is rendered cursor XML instead of stored text.
		if (this.cursorIndex >= 0)
		{
			result = this.cursors.n(0).ToString();
		}
		else
		{
			result = this.textValues.LN(0);
		}
		return result;
	}
	public ColumnList<string> GetAttributeNames()
	{
		ColumnList<string> result = this.attributeNames;
		return result;
	}
	public ColumnList<string> GetAttributeValues()
	{
		ColumnList<string> result = this.attributeValues;
		return result;
	}
	public void AddAttribute(string name, string value)
	{
		// Same rule as AddText, except that a writeMode other than 1 leaves the lists unchanged
		// rather than clearing them.
		if (this.cursorIndex >= 0)
		{
			this.cursors.n(this.cursorIndex).AddAttribute(name, value);
			if (this.writeMode == 1)
			{
				this.attributeNames.Add(name);
				this.attributeValues.Add(value);
			}
		}
		else
		{
			this.attributeNames.Add(name);
			this.attributeValues.Add(value);
		}
	}
	public void ClearAttributes()
	{
		this.attributeNames.Clear();
		this.attributeValues.Clear();
	}
	public PathNode GetParentNode()
	{
		PathNode result = this.parentNode;
		return result;
	}
	public void SetParentNode(PathNode node)
	{
		this.parentNode = node;
	}
	public ItemList2<PathNode> GetChildNodes()
	{
		ItemList2<PathNode> result = this.childNodes;
		return result;
	}
	public void AddChildNode(PathNode node)
	{
		this.childNodes.Add(node);
		// HasChildNode only checks childIndex keys; the stored 0 is not read.
		this.childIndex.X(node.GetName(), 0);
	}
	public bool HasChildNode(string name)
	{
		bool result = this.childIndex.ContainsKey(name);
		return result;
	}
	public bool IsOpen()
	{
		bool result = this.cursorIndex >= 0;
		return result;
	}
	public void Open(string name, bool indent)
	{
		// Each Open adds a new cursor and makes it active, so earlier cursors stay in the list;
		// writeMode restarts at 0.
		this.cursors.Add(new ElementCursor(name, indent));
		this.cursorIndex++;
		this.writeMode = 0;
	}
	public void SetTopName(string name)
	{
		// Both this and CloseTop act on the active cursor only, so Open must have been called
		// first.
		this.cursors.n(this.cursorIndex).PushNode(name);
		this.writeMode++;
	}
	public void CloseTop()
	{
		this.cursors.n(this.cursorIndex).PopNode();
	}
	/// <summary>
	/// Prefix and attributes are left as they were.
	/// </summary>
	public void Reset()
	{
		this.path = string.Empty;
		this.localName = string.Empty;
		this.textValues.Clear();
		this.cursors.Clear();
		this.cursorIndex = -1;
		this.parentNode = null;
		this.childIndex.Clear();
		// Children are reset but stay in childNodes.
		foreach (PathNode child in this.childNodes)
		{
			child.Reset();
		}
	}
}
}
