/*
 * Receives parsing callbacks through ITextWriter and captures the content of registered element
 * paths. BeginElement and FinishElement keep pathBuilder as the current path of local names; when
 * a begun path matches a registered one through StringUtil2.e, skipping turns on, and text and
 * string callbacks feed contentBuffer until that element finishes, when the content is kept under
 * its path.
 */
using System;
namespace Licensing {
internal class XmlStreamWriter : ITextWriter
{
	protected internal WriterOptions command;
	private ItemList2<string> elementPaths = new ItemList2<string>();
	private RenameMap<string, ItemList2<string>> capturedValues = new RenameMap<string, ItemList2<string>>();
	private string encoding = "utf-8";
	protected internal CharBuffer pathBuilder = new CharBuffer();
	protected internal CharBuffer contentBuffer = new CharBuffer();
	protected internal bool skipping = false;
	protected internal CharBuffer errorBuffer = new CharBuffer();
	private string capturePath;
	public void RegisterElement(string path)
	{
		this.elementPaths.Add(path);
	}
	/// <summary>
	/// Creates a WriterOptions bound to this writer and hands it two settings and the xml; the
	/// result depends only on errorBuffer, which WriteText feeds when decoding text throws.
	/// </summary>
	public bool Open(string xml)
	{
		this.command = new WriterOptions(this);
		this.command.r(false);
		this.command.i(false);
		this.command.rD("CacheContent=false");
		this.command.rD("CheckPendingException=false");
		this.command.rJ(xml);
		bool result = this.errorBuffer.b() == 0;
		return result;
	}
	public virtual void BeginElement(string a, string b, string c, bool d)
	{
		b = this.GetLocalName(b);
		this.pathBuilder.cw("/").cw(b);
		string text = this.pathBuilder.ToString();
		foreach (string text2 in this.elementPaths)
		{
			if (StringUtil2.e(text2, text))
			{
				// capturePath is set only when capture starts, so a nested match inside a captured
				// element does not move the end point.
				if (!this.skipping)
				{
					this.capturePath = text;
				}
				this.skipping = true;
				break;
			}
		}
	}
	public virtual void FinishElement(string a, string b, string c, bool d)
	{
		b = this.GetLocalName(b);
		// Captures for one path accumulate in one list, one entry per occurrence; the finally
		// block ends capture and starts a fresh contentBuffer even if saving fails.
		if (this.skipping && this.pathBuilder.ToString() == this.capturePath)
		{
			try
			{
				string key = this.pathBuilder.ToString();
				if (this.capturedValues.ContainsKey(key))
				{
					this.capturedValues.h(key).Add(this.contentBuffer.ToString());
				}
				else
				{
					ItemList2<string> values = new ItemList2<string>();
					values.Add(this.contentBuffer.ToString());
					this.capturedValues.X(key, values);
				}
			}
			finally
			{
				this.skipping = false;
				this.contentBuffer = new CharBuffer();
			}
		}
		// Takes off the "/" and local name that BeginElement added: for local name "item", num is
		// the buffer's b() minus 5.
		int num = this.pathBuilder.b() - (b.Length + 1);
		this.pathBuilder.q(num);
	}
	public void WriteText(string a)
	{
		if (this.skipping)
		{
			try
			{
				this.contentBuffer.cw(ExpressionUtil.hh(a));
			}
			catch (Exception ex)
			{
				this.errorBuffer.cw(ExpressionUtil.ln(ex));
			}
		}
	}
	public void WriteComment(string a)
	{
	}
	public void WriteProcessingInstruction(string a)
	{
	}
	public void WriteCharEntity(int a, string b)
	{
	}
	public void WriteDocType(string a, string[] b)
	{
	}
	public void WriteEntityRef(string a)
	{
	}
	public void WriteEvdeFen(string a)
	{
	}
	public void WriteWhitespace(string a)
	{
	}
	public void WriteString(string a, string b)
	{
		if (this.skipping)
		{
			this.contentBuffer.cw(b);
		}
	}
	public void WriteRawAttribute(string a, string b)
	{
	}
	protected internal string GetLocalName(string name)
	{
		// Only the first colon counts; everything before it is dropped.
		int int_ = name.IndexOf(':');
		string result;
		if (int_ > -1)
		{
			result = StringUtil2.b(name, int_ + 1);
		}
		else
		{
			result = name;
		}
		return result;
	}
}
}
