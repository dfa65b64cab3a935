/*
 * Keeps a cursor into one XmlElement tree: PushNode adds a child under the current element and
 * moves into it, PopNode moves back up, and attribute and text calls go to whichever element is
 * current. closed starts true, turns false when PushNode creates a root, and turns true again when
 * PopNode runs at the root or ClearTree runs.
 */
namespace Licensing {
internal sealed class ElementCursor
{
	private string name = string.Empty;
	private XmlElement current = null;
	private bool closed = true;
	private bool indent = true;
	public ElementCursor()
	{
	}
	public ElementCursor(string name, bool indent)
	{
		this.name = name;
		this.indent = indent;
	}
	public string GetName()
	{
		string result = this.name;
		return result;
	}
	public bool IsClosed()
	{
		bool result = this.closed;
		return result;
	}
	public override string ToString()
	{
		CharBuffer buffer = new CharBuffer();
		this.current.WriteTo(string.Empty, buffer, this.indent);
		string result = buffer.ToString();
		return result;
	}
	public void ClearTree()
	{
		XmlElement element = this.current;
		while (element != null)
		{
			// The parent is read before Reset runs, because Reset nulls the element's parent link.
			XmlElement parentElement = element.GetParent();
			element.Reset();
			element = parentElement;
		}
		this.closed = true;
	}
	public void Reset()
	{
		if (this.current != null)
		{
			this.current.Reset();
		}
		this.current = null;
	}
	public void PushNode(string nodeName)
	{
		if (this.current == null)
		{
			this.current = new XmlElement(nodeName);
			this.closed = false;
		}
		else
		{
			XmlElement element = new XmlElement(nodeName);
			element.SetParent(this.current);
			this.current.AddChild(element);
			this.current = element;
		}
	}
	public void PopNode()
	{
		// At the root PopNode does not move; it only marks the tree closed.
		if (this.current.GetParent() != null)
		{
			this.current = this.current.GetParent();
		}
		else
		{
			this.closed = true;
		}
	}
	public void AddAttribute(string attributeName, string value)
	{
		if (this.current != null)
		{
			this.current.AddAttribute(attributeName, value);
		}
	}
	public void SetText(string text)
	{
		if (this.current != null)
		{
			this.current.SetTextValue(text);
		}
	}
}
}
