/*
 * Builds a list of XmlElement roots from XPath-style strings and renders them as one XML document.
 * Each InsertXPath call breaks the path into '/'-separated parts and walks them with current as
 * the position: at the top it selects or creates a root, and below that it selects the index-th
 * child with the part's name, adding empty filler siblings when the index lies past the existing
 * ones. current returns to null after each path, so every call starts again from the roots, and
 * rowMode adds extra handling for elements named "Row".
 */
using System;
namespace Licensing {
internal class XPathWriter
{
	private NodeList roots;
	private XmlElement current;
	private bool writeDeclaration = true;
	private bool rowMode = false;
	internal CharBuffer output = new CharBuffer();
	public XPathWriter()
	{
		this.roots = new NodeList();
	}
	public void AddXPath(string xpath, string value)
	{
		this.InsertXPath(xpath, value, true);
	}
	public void InsertXPath(string xpath, string value, bool encode)
	{
		try
		{
			string[] parts = ExpressionUtil.jj(xpath, false, '/');
			for (int partIndex = 0; partIndex < parts.Length; partIndex++)
			{
				string part = parts[partIndex];
				if (part.Equals(string.Empty))
				{
					continue;
				}
				string elementName = this.GetElementName(part);
				// Without a bracket the index is 0; among children indices count from 0, so "b[2]"
				// means the third b.
				int index = 0;
				if (part.IndexOf('[') > -1)
				{
					index = this.GetIndex(part);
				}
				string attributeName = this.GetAttributeName(part);
				if (this.current == null)
				{
					// A root matches when its name equals the part's and its position in roots
					// equals index, so here the index counts all roots, not only same-named ones;
					// in row mode any root whose first child is a Row also matches.
					for (int rootIndex = 0; rootIndex < this.roots.g(); rootIndex++)
					{
						XmlElement root = (XmlElement) this.roots.g(rootIndex);
						if ((root.GetElementName().Equals(elementName) && index == rootIndex) || (this.rowMode && root.GetChildren().g() > 0 && root.GetChild(0).GetElementName().Equals("Row")))
						{
							this.current = root;
							break;
						}
					}
					// Outside row mode, padding roots come first: with no roots and "/a[2]", two
					// empty a roots are added and the new a becomes the third.
					while (!this.rowMode && this.roots.g() < index)
					{
						this.roots.Add(new XmlElement(elementName, string.Empty, string.Empty, null, encode));
					}
					if (this.current == null)
					{
						this.current = new XmlElement(elementName, value, attributeName, null, encode);
						this.roots.Add(this.current);
					}
					else if (!ExpressionUtil.qV(attributeName))
					{
						this.current.AddAttribute(attributeName, value);
					}
					else if (this.rowMode && index > 0 && this.current.GetChild(0).GetElementName().Equals("Row"))
					{
						XmlElement row = new XmlElement("Row", value, attributeName, null, encode);
						this.current.AddChild(row);
						this.current = row;
					}
				}
				else
				{
					bool found = false;
					int matchCount = -1;
					int matchIndex = -1;
					// Counts same-named children from -1 and stops once the count reaches index,
					// so matchCount == index means the wanted child exists at matchIndex, and a
					// lower count means it must be created.
					for (int childIndex = 0; matchCount < index && childIndex < this.current.GetChildren().g(); childIndex++)
					{
						if (this.current.GetChild(childIndex).GetElementName().Equals(elementName))
						{
							found = true;
							matchCount++;
							matchIndex = childIndex;
						}
					}
					if (!found)
					{
						if (this.rowMode)
						{
							if (this.roots.g() == index && elementName.Equals("Row"))
							{
								for (int rootIndex = 0; rootIndex < this.roots.g(); rootIndex++)
								{
									XmlElement root = (XmlElement) this.roots.g(rootIndex);
									if (root.GetElementName().Equals(this.current.GetElementName()))
									{
										XmlElement row = new XmlElement("Row", root.GetTextValue());
										((XmlElement) this.roots.g(0)).AddChild(row);
										matchCount++;
									}
								}
								this.roots.K(1);
							}
						}
						// Fillers start from matchCount -1: for index 2 with no match, two empty
						// fillers are added, so the new child is the third of its name.
						while (matchCount < index - 1)
						{
							XmlElement filler = new XmlElement(elementName, string.Empty, string.Empty, null, encode);
							this.current.AddChild(filler);
							matchCount++;
						}
						// A new child takes the value as text or as an attribute, as the part's
						// attribute name decides, even when it is not the last part of the path.
						XmlElement child = new XmlElement(elementName, ExpressionUtil.qV(attributeName) ? value : string.Empty, null, null, encode);
						child.AddAttribute(attributeName, (!ExpressionUtil.qV(attributeName)) ? value : string.Empty);
						this.current.AddChild(child);
						this.current = child;
					}
					else if (matchCount == index)
					{
						// An existing child is written to only when it is the last part: the value
						// is added as an attribute or replaces the text, and its encoding flag is
						// reset; earlier matches are just stepped into.
						if (partIndex == parts.Length - 1)
						{
							this.current = this.current.GetChild(matchIndex);
							if (!ExpressionUtil.qV(attributeName))
							{
								this.current.AddAttribute(attributeName, value);
							}
							else
							{
								this.current.SetTextValue(value);
							}
							this.current.SetEncodeValue(encode);
						}
						else
						{
							this.current = this.current.GetChild(matchIndex);
						}
					}
					else if (matchCount < index)
					{
						if (this.rowMode && elementName.Equals("Row"))
						{
							XmlElement row = new XmlElement(elementName, value, attributeName, null, encode);
							this.current.AddChild(row);
							if (partIndex != parts.Length - 1)
							{
								this.current = row;
							}
						}
						else if (this.rowMode && index > 0 && this.current.GetChild(0).GetChildren().g() > 0 && this.current.GetChild(0).GetChild(0).GetElementName().Equals("Row"))
						{
							this.current = this.current.GetChild(matchIndex);
							XmlElement row = new XmlElement("Row", value, attributeName, null, encode);
							this.current.AddChild(row);
							this.current = row;
						}
						else
						{
							while (matchCount < index - 1)
							{
								XmlElement filler = new XmlElement(elementName, string.Empty, string.Empty, null, encode);
								this.current.AddChild(filler);
								matchCount++;
							}
							XmlElement child = new XmlElement(elementName, value, attributeName, null, encode);
							this.current.AddChild(child);
							this.current = child;
						}
					}
					else
					{
						throw new LogException("Invalid Xpath", "XPath index is invalid.  You have skipped a repeated element.");
					}
				}
			}
			this.current = null;
		}
		catch (LogException ex)
		{
			// Index and element errors raised as LogException leave as ConversionException
			// carrying the full message.
			throw new ConversionException("Error adding XPath: " + ex.GetFullMessage());
		}
	}
	public void Clear()
	{
		for (int index = 0; index < this.roots.g(); index++)
		{
			XmlElement root = (XmlElement) this.roots.g(index);
			root.ClearChildren();
		}
		this.roots.Clear();
		this.current = null;
		this.output.l(0);
	}
	private string GetAttributeName(string part)
	{
		int int_ = part.IndexOf('@');
		string result;
		if (int_ == -1)
		{
			result = string.Empty;
		}
		else
		{
			result = StringUtil2.b(part, int_ + 1);
		}
		return result;
	}
	private int GetIndex(string part)
	{
		int int_ = part.IndexOf('[');
		int int_2 = part.IndexOf(']');
		// A '[' without a ']' falls back to "0"; text that qE rejects becomes a LogException
		// naming the part.
		string string_ = "0";
		if (int_ >= 0 && int_2 >= 0)
		{
			string_ = StringUtil2.i(part, int_ + 1, int_2);
		}
		int result;
		try
		{
			result = ExpressionUtil.qE(string_);
		}
		catch (Exception)
		{
			throw new LogException("MIRORELXmlWriter Error", "Illegal XPath, predicate only supports indicies. XPath=" + part);
		}
		return result;
	}
	private string GetElementName(string part)
	{
		int int_ = part.IndexOf('[');
		string result;
		if (int_ >= 0)
		{
			result = StringUtil2.i(part, 0, int_);
		}
		else
		{
			int int_2 = part.IndexOf('@');
			if (int_2 >= 0)
			{
				int int_3 = part.IndexOf('@');
				result = StringUtil2.i(part, 0, int_3);
			}
			else
			{
				result = part;
			}
		}
		return result;
	}
	public void SetIndent(bool value)
	{
		this.writeDeclaration = value;
	}
	public void SetRowMode(bool value)
	{
		this.rowMode = value;
	}
	public override string ToString()
	{
		// Each call rebuilds the text from the roots; the declaration is written first when
		// writeDeclaration is set, which SetIndent controls, and the roots are written with
		// indentation.
		this.output.l(0);
		if (this.writeDeclaration)
		{
			this.output.cw("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
		}
		for (int index = 0; index < this.roots.g(); index++)
		{
			((XmlElement) this.roots.g(index)).WriteTo(string.Empty, this.output);
		}
		string result = this.output.ToString();
		return result;
	}
}
}
