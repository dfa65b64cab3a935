/*
 * Holds a stack of ElementCursor objects, one per pushed name, each built with the shared indent
 * setting; topIndex marks the top, so IsEmpty and GetCount follow from it alone. The Set and Close
 * methods either address one cursor by position or loop over every cursor from 0 to topIndex, so a
 * single PushNode, PopNode, attribute or text reaches all stacked cursors at once. GetTopPath
 * renders only the top cursor's tree.
 */
using System;
namespace Licensing {
internal class ElementStack
{
	private ItemList2<ElementCursor> cursors;
	/// <summary>
	/// -1 means empty; Push raises it and Pop lowers it, so after three pushes topIndex is 2 and
	/// GetCount returns 3.
	/// </summary>
	private int topIndex = -1;
	private bool indent = true;
	public ElementStack()
	{
		this.cursors = new ItemList2<ElementCursor>();
		this.topIndex = -1;
	}
	public bool IsEmpty()
	{
		bool result = this.topIndex < 0;
		return result;
	}
	public int GetCount()
	{
		int result = this.topIndex + 1;
		return result;
	}
	public void Push(string name)
	{
		this.cursors.Add(new ElementCursor(name, this.indent));
		this.topIndex++;
	}
	public void Pop()
	{
		this.cursors.n(this.topIndex).Reset();
		this.cursors.q(this.topIndex);
		this.topIndex--;
	}
	public bool IsTopClosed()
	{
		// An empty stack reports false without touching the list.
		bool result;
		if (this.topIndex < 0)
		{
			result = false;
		}
		else
		{
			result = this.cursors.n(this.topIndex).IsClosed();
		}
		return result;
	}
	public bool ContainsName(string name)
	{
		for (int index = 0; index <= this.topIndex; index++)
		{
			if (this.cursors.n(index).GetName().Equals(name))
			{
				return true;
			}
		}
		return false;
	}
	public string GetTopName()
	{
		string result = this.cursors.n(this.topIndex).GetName();
		return result;
	}
	public string GetTopPath()
	{
		string result = this.cursors.n(this.topIndex).ToString();
		return result;
	}
	public void SetNameAt(string name, int position)
	{
		this.cursors.n(position).PushNode(name);
	}
	public void SetAllNames(string name)
	{
		for (int index = 0; index <= this.topIndex; index++)
		{
			this.cursors.n(index).PushNode(name);
		}
	}
	public void CloseAll()
	{
		for (int index = 0; index <= this.topIndex; index++)
		{
			this.cursors.n(index).PopNode();
		}
	}
	public void SetAllAttributes(string name, string value)
	{
		for (int index = 0; index <= this.topIndex; index++)
		{
			this.cursors.n(index).AddAttribute(name, value);
		}
	}
	public void SetAttributeAt(string name, string value, int position)
	{
		this.cursors.n(position).AddAttribute(name, value);
	}
	public void SetAllTexts(string text)
	{
		for (int index = 0; index <= this.topIndex; index++)
		{
			this.cursors.n(index).SetText(text);
		}
	}
}
}
