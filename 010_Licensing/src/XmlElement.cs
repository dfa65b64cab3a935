/*
 * Represents one XML element with a name, text, parallel attribute name and value lists, child
 * elements and an optional parent link, and writes itself and its subtree as XML text. Text is
 * stored as given and passed through GetEscapedText only at write time when encodeValue is set.
 */
using System;
namespace Licensing {
internal class XmlElement
{
	private string elementName;
	private string textValue;
	private NodeList attributeNames;
	private NodeList attributeValues;
	private NodeList children;
	private bool encodeValue;
	public XmlElement(string name) : this(name, (string) null, (string) null, (NodeList) null, true)
	{
	}
	public XmlElement(string name, string value) : this(name, value, (string) null, (NodeList) null, true)
	{
	}
	private XmlElement parent = null;
	/// <summary>
	/// SetElementName runs first and throws LogException for a rejected name; when an attribute
	/// name is supplied the value becomes that attribute and the text is left empty, otherwise the
	/// value is the text. A supplied childList becomes the children list itself.
	/// </summary>
	public XmlElement(string name, string value, string attributeName, NodeList childList, bool encode)
	{
		SetElementName(name);
		bool p = !(attributeNames == null);
		if (!p)
		{
			attributeNames = new NodeList();
			attributeValues = new NodeList();
		}
		p = ExpressionUtil.qV(attributeName);
		if (!p)
		{
			attributeNames.Add((object) attributeName);
			attributeValues.Add((object) value);
			SetTextValue(string.Empty);
		}
		else
		{
			SetTextValue(value);
		}
		encodeValue = encode;
		p = !(childList == null);
		if (!p)
		{
			children = new NodeList();
		}
		else
		{
			children = childList;
		}
	}
	public string GetElementName()
	{
		string string_1 = this.elementName;
		return string_1;
	}
	public void SetElementName(string name)
	{
		bool boolean_1 = !ExpressionUtil.qV(name);
		if (!boolean_1)
		{
			throw new LogException("XmlNode Error", "You must specify an element name.");
		}
		this.elementName = name;
	}
	public string GetTextValue()
	{
		string string_1 = this.textValue;
		return string_1;
	}
	public string GetEscapedText()
	{
		string result;
		bool boolean_1 = !ExpressionUtil.qV(this.textValue);
		if (!boolean_1)
		{
			result = this.textValue;
		}
		else
		{
			result = ExpressionUtil.hq(this.textValue);
		}
		return result;
	}
	public void SetTextValue(string value)
	{
		// Values for which qV is true are stored as an empty string.
		bool boolean_1 = !ExpressionUtil.qV(value);
		if (!boolean_1)
		{
			this.textValue = string.Empty;
		}
		else
		{
			this.textValue = value;
		}
	}
	public void SetEncodeValue(bool encode)
	{
		this.encodeValue = encode;
	}
	public NodeList GetAttributeNames()
	{
		NodeList nodeList = this.attributeNames;
		return nodeList;
	}
	public void SetParent(XmlElement element)
	{
		this.parent = element;
	}
	public XmlElement GetParent()
	{
		XmlElement element = this.parent;
		return element;
	}
	public NodeList GetChildren()
	{
		NodeList nodeList = this.children;
		return nodeList;
	}
	public XmlElement GetChild(int index)
	{
		XmlElement result = (XmlElement) this.children.g(index);
		return result;
	}
	public void AddChild(XmlElement child)
	{
		this.GetChildren().Add(child);
	}
	public void ClearChildren()
	{
		this.GetChildren().Clear();
	}
	public void AddAttribute(string name, string value)
	{
		// Names for which qV is true are ignored, so the name and value lists keep the same
		// length.
		bool boolean_1 = ExpressionUtil.qV(name);
		if (!boolean_1)
		{
			this.attributeNames.Add(name);
			this.attributeValues.Add(value);
		}
	}
	/// <summary>
	/// Children are cleared from this element but not reset themselves; ElementCursor.ClearTree
	/// walks parents instead.
	/// </summary>
	public void Reset()
	{
		this.elementName = string.Empty;
		this.textValue = string.Empty;
		this.attributeNames.Clear();
		this.attributeValues.Clear();
		this.parent = null;
		this.children.Clear();
		this.encodeValue = false;
	}
	public void WriteTo(string indentText, CharBuffer buffer)
	{
		this.WriteTo(indentText, buffer, true);
	}
	public void WriteTo(string indentText, CharBuffer buffer, bool indent)
	{
		int index;
		// With indent on, each child level adds two spaces and a line break comes before the
		// closing tag of an element with children; with indent off neither is written.
		if (indent && buffer.b() > 0)
		{
			buffer.cw("\r\n");
		}
		buffer.cw(indentText).cw("<");
		// The name "~empty~" is left out of both tags, giving "<>" and "</>".
		if (!this.GetElementName().Equals("~empty~"))
		{
			buffer.cw(this.GetElementName());
		}
		index = 0;
		while (index < this.GetAttributeNames().g())
		{
			string str = (string) this.attributeNames.g(index);
			string str2 = (string) this.attributeValues.g(index);
			if (!ExpressionUtil.qV(str2))
			{
				str2 = ExpressionUtil.hq(str2);
			}
			buffer.cw(" ").cw(str).cw("=");
			buffer.cw("\"").cw(str2).cw("\"");
			index++;
		}
		buffer.cw(">");
		// An element with children writes only them; its own text is written only when it has no
		// children, escaped through GetEscapedText when encodeValue is set.
		if (this.GetChildren().g() > 0)
		{
			index = 0;
			while (index < this.GetChildren().g())
			{
				if (!indent)
				{
					this.GetChild(index).WriteTo(string.Empty, buffer, indent);
				}
				else
				{
					this.GetChild(index).WriteTo(indentText + "  ", buffer, indent);
				}
				index++;
			}
			if (indent)
			{
				buffer.cw("\r\n");
			}
			buffer.cw(indentText).cw("</");
			if (!this.GetElementName().Equals("~empty~"))
			{
				buffer.cw(this.GetElementName());
			}
			buffer.cw(">");
		}
		else
		{
			if (this.encodeValue)
			{
				buffer.cw(this.GetEscapedText());
			}
			else
			{
				buffer.cw(this.GetTextValue());
			}
			buffer.cw("</");
			if (!this.GetElementName().Equals("~empty~"))
			{
				buffer.cw(this.GetElementName());
			}
			buffer.cw(">");
		}
	}
}
}
