/*
 * Parses RSBScript text into a tree of element nodes and runs it. The runtime also uses the tag
 * handlers here to check, execute and generate code for individual tags, and to write call results
 * as HTML. ScriptProcessor is the callback target of XmlScriptReader: text, comments and
 * processing instructions become rsb:print child nodes of the current element, and each element's
 * handler is created through ElementFactory when the parser reports it. Callback errors are
 * gathered in a string rather than thrown, and Parse raises them together once all input is
 * consumed. Parse (or Validate, which loads the file and calls it) must run before GetRootElement
 * or Execute return anything useful. The tag classes check their parent and attributes when
 * constructed, run their child handlers in document order, and emit C# only through CSharpWriter2.
 */
using System;
using System.IO;
using System.Text;

namespace Licensing {
  /// <summary>
  ///  Interfaces between the SAX based parser and RSBScript runtime
  /// </summary>
  internal sealed class ScriptProcessor : IContentHandler, IRequestHandler {
    /// <summary>
    /// Collects one message per LogException caught in a parser callback. Parse resets it to ""
    /// before parsing and throws if it is no longer empty afterwards, so a single run reports all
    /// callback errors at once.
    /// </summary>
    private string errors;

    /// <summary>
    /// The print directive that later text may be appended to. It is paired with printParent, and
    /// Flush clears it so that text after a child element starts a new print node.
    /// </summary>
    private PrintDirective currentPrint;

    /// <summary>
    /// The element that currentPrint was added to. AddPrintNode reuses currentPrint only while the
    /// parser's current node is still this element.
    /// </summary>
    private ElementNode printParent;

    private string fileName;

    private XmlScriptReader parser;

    /// <summary>
    /// Set by SelectRoot to the node the parser selects for "/".
    /// </summary>
    public ElementNode rootNode = null;

    public ScriptBlock rootElement = null;

    /// <summary>
    /// Pushed onto the context's DirectoryStack for the length of Execute, and passed by LoadScript
    /// to Parse as the parser's working directory.
    /// </summary>
    private string directory = null;

    /// <summary>
    /// When true, Parse wraps the input in an rsb:script element that declares both the rsb and RSB
    /// prefixes. This lets a script with several top-level tags, or none, still parse as one
    /// document.
    /// </summary>
    public bool wrapInRootElement = true;

    /// <summary>
    /// Holds text that has not yet been turned into a print node. AppendRaw adds to it; AppendText,
    /// Flush and Finish empty it.
    /// </summary>
    private CharBuffer text = new CharBuffer();

    /// <summary>
    /// Records that printable content has arrived since the last element boundary. Flush and Finish
    /// call FlushLine only when it is set.
    /// </summary>
    private bool hasContent = false;

    private string scriptText = "";

    /// <summary>
    /// Passed to SetValidating when Parse creates the reader.
    /// </summary>
    private bool strict = false;

    /// <summary>
    /// When empty, LoadScript reads the file with ScriptEncoding.Default; otherwise it reads with
    /// this encoding name.
    /// </summary>
    private string encoding = null;

    /// <summary>
    /// A null name leaves fileName and directory null, so Validate then throws and Execute pushes
    /// no directory.
    /// </summary>
    public ScriptProcessor(string a) {
      bool b = a != null;
      if (b) {
        this.fileName = NameCheck.ResolvePath(null, a);
        this.directory = NameCheck.GetDirectoryName(this.fileName);
      }
      printParent = null;
      currentPrint = null;
    }

    /// <summary>
    /// Stores the path and directory exactly as given, without resolving either one.
    /// </summary>
    public ScriptProcessor(string a, string c) {
      this.fileName = a;
      this.directory = c;
      printParent = null;
      currentPrint = null;
    }

    public ScriptBlock GetRootElement() {
      ScriptBlock a = rootElement;
      return a;
    }

    /// <summary>
    /// The push and the pop both test the same field, so the DirectoryStack stays balanced even
    /// when the script throws. If rootElement is null, the directory is still pushed and popped but
    /// nothing runs.
    /// </summary>
    public void Execute(ExecutionContext a) {
      bool b;

      try {
        b = directory != null;
        if (b) {
          a.DirectoryStack.Push(directory);
        }
        b = rootElement != null;
        if (b) {
          rootElement.Execute2(a);
        }
      }finally {
        b = directory != null;
        if (b) {
          a.DirectoryStack.Pop();
        }
      }
    }

    /// <summary>
    /// Parses the whole file as the script body, with no prefix or suffix text around it.
    /// </summary>
    private void LoadScript(string a) {
      string b = null;
      bool c = NameCheck.IsEmpty(encoding);
      if (c) {
        b = NameCheck.ReadFile(null, a, ScriptEncoding.Default);
      }else {
        b = NameCheck.ReadFileWithEncoding(null, a, encoding);
      }
      this.Parse(directory, a, b, null, null);
    }

    /// <summary>
    /// Passes on only the buffered text before the first newline, and drops a carriage return just
    /// before it. For "ab\r\ncd", the newline is at index 3 and index 2 holds '\r', so a becomes 2
    /// and "ab" is passed on. Without a newline, the whole buffer is passed on.
    /// </summary>
    private void FlushLine() {
      int a = text.IndexOf("\n");
      string b = null;
      bool c = a != -1;
      if (c) {
        c = a > 0 && text.CharAt(a - 1) == '\r';
        if (c) {
          a--;
        }
        b = StringUtil2.Substring(text, 0, a);
      }else {
        b = text.ToString();
      }
      AddPrintNode(b);
    }

    /// <summary>
    /// Does nothing when the parser has no current node. A LogException is added to errors instead
    /// of propagating, so parsing continues and later problems are reported too.
    /// </summary>
    private void AddPrintNode(string a) {
      try {
        ElementNode b = parser.CurrentNode;
        ElementNode d;
        bool e = b == null;
        if (e) {
          return;
        }
        // A new print node is needed when the text belongs to a different element than the last
        // one, or when Flush has cleared currentPrint. Otherwise consecutive text chunks under one
        // element merge into a single print directive.
        e = printParent != b || currentPrint == null;
        if (e) {
          // Builds an rsb:print element in the script namespace, with empty attribute and child
          // lists and -1 for both position fields, stamped with the parser's current line.
          d = new ElementNode(b, "http://www.melmetro.com/ns?RsbOps/v2/", "rsb:print", "rsb", "print", new NodeList(), new NodeList(), -1, -1, parser, parser.CurrentLine);
          d.Text.Append(a);
          // ElementFactory.Create attaches the handler that the cast to PrintDirective below
          // depends on, so it must run before Handler is read.
          ElementFactory.Create(d);
          b.AppendChild(d);
          printParent = b;
          currentPrint = (PrintDirective) d.Handler;
        }else {
          currentPrint.AppendText(a);
        }
      }catch (LogException e) {
        ScriptProcessor m = this;
        string f = m.errors;
        string[] l = new string[] { f, "Code: ", e.GetSource(), "\nMessage: ", ExceptionText.Format(e), "\n" };

        m.errors = string.Concat(l);
      }
    }

    // Handles a CharData event that delivers the text as a string parameter.
    public void AppendText(string a) {
      // Null or empty text is ignored and does not set hasContent.
      bool b = a == null || a.Length == 0;
      if (b) {
        return;
      }
      text.Append(a);
      // The whole buffer is sent, so any raw text already gathered by AppendRaw goes out together
      // with this string.
      AddPrintNode(text.ToString());
      hasContent = true;
      text.SetLength(0);
    }

    public void OnWhitespace(string a) {
    }

    /// <summary>
    /// Runs when the parser reports an element. Pending text is emitted first so it stays ahead of
    /// the element among its parent's children. Then the element's handler is created, and
    /// currentPrint is cleared so that following text is not added to a print node that comes
    /// before this element.
    /// </summary>
    public void Flush(string tag_uri, string tag_local_name, string tag_qname, bool hasChildren) {
      ElementNode a;
      bool b = hasContent;
      if (b) {
        FlushLine();
      }
      text.SetLength(0);
      hasContent = false;
      a = parser.CurrentNode;
      try {
        // Handler constructors such as those of the tag classes below check parents and attributes
        // here. Their LogExceptions are gathered in errors with the full message.
        ElementFactory.Create(a);
        b = currentPrint != null;
        if (b) {
          currentPrint = null;
        }
      }catch (LogException c) {
        ScriptProcessor e = this;
        string f = e.errors;
        string[] g = new string[] { f, c.GetSource(), " -- ", c.GetFullMessage(), " -- ", ExceptionText.Format(c), "\n" };

        e.errors = string.Concat(g);
      }
    }

    public void OnIgnorableWhitespace(string a) {
    }

    public void OnInstruction(int a, string c) {
    }

    public void OnTarget(string a, string[] c) {
    }

    /// <summary>
    /// Adds text without setting hasContent, so it reaches the output only through a later
    /// AppendText or through a FlushLine triggered by other content.
    /// </summary>
    public void AppendRaw(string a) {
      text.Append(a);
    }

    // Adds a comment or declaration as printed output of the current node.
    public void AddCommentNode(string a) {
      // Each comment always gets its own print node and currentPrint is left unchanged. For
      // example, "-- note --" is printed as "<!-- note -->".
      ElementNode b, d;
      bool f = a == null || a.Length == 0;
      if (f) {
        return;
      }
      b = parser.CurrentNode;
      f = b == null;
      if (f) {
        return;
      }

      try {
        d = new ElementNode(b, "http://www.melmetro.com/ns?RsbOps/v2/", "rsb:print", "rsb", "print", new NodeList(), new NodeList(), -1, -1, parser, parser.CurrentLine);
        d.Text.Append("<!" + a + ">");
        ElementFactory.Create(d);
        b.AppendChild(d);
      }catch (LogException e) {
        ScriptProcessor m = this;
        string g = m.errors;
        string[] h = new string[] { g, "Code: ", e.GetSource(), "\nMessage: ", ExceptionText.Format(e), "\n" };

        m.errors = string.Concat(h);
      }
      // Set even when creating the node failed, so the next element boundary still flushes the
      // buffer.
      hasContent = true;
    }

    // Adds a processing instruction as printed output of the current node.
    public void AddProcessingInstruction(string a) {
      // The instruction text is wrapped back into its markup. For example, "xml-stylesheet
      // href='a'" becomes "<?xml-stylesheet href='a'?>".
      ElementNode b, d;
      bool f = a == null || a.Length == 0;
      if (f) {
        return;
      }
      b = parser.CurrentNode;
      f = b == null;
      if (f) {
        return;
      }

      try {
        d = new ElementNode(b, "http://www.melmetro.com/ns?RsbOps/v2/", "rsb:print", "rsb", "print", new NodeList(), new NodeList(), -1, -1, parser, parser.CurrentLine);
        d.Text.Append("<?" + a + "?>");
        ElementFactory.Create(d);
        b.AppendChild(d);
      }catch (LogException e) {
        ScriptProcessor m = this;
        string g = m.errors;
        string[] h = new string[] { g, "Code: ", e.GetSource(), "\nMessage: ", ExceptionText.Format(e), "\n" };

        m.errors = string.Concat(h);
      }
      hasContent = true;
    }

    public void OnStartPrefixMapping(string a, string c) {
    }

    /// <summary>
    /// Emits any pending line and resets the buffer. Unlike Flush, it creates no handler and leaves
    /// currentPrint as it is.
    /// </summary>
    public void Finish(string tag_uri, string tag_local_name, string tag_qname, bool hasChildren) {
      bool a = hasContent;
      if (a) {
        FlushLine();
      }
      text.SetLength(0);
      hasContent = false;
    }

    public void OnEndPrefixMapping(string a, string c) {
    }

    // Checks that the script file exists and parses it.
    public void Validate() {
      string a;
      IWritableFileSystem d;
      // A null or empty fileName is rejected before any file system access.
      bool c = fileName != null && !fileName.Equals("");
      if (!c) {
        throw new LogException("rsb:parse", "The script filename should be specified.");
      }
      a = fileName;
      d = new LocalFileSystem(null);

      try {
        // A false result is turned into an IOException, so both a missing file and an IOException
        // thrown by Exists end up as the same "does not exist" LogException.
        c = d.Exists(a, "");
        if (!c) {
          throw new System.IO.IOException();
        }
      }catch (System.IO.IOException) {
        throw new LogException("rsb:parse", "The file '" + fileName + "' does not exist.");
      }
      LoadScript(fileName);
    }

    /// <summary>
    /// Takes, in order, the working directory, the file name (null becomes ""), the script text,
    /// optional text parsed before the script and optional text parsed after it. Each piece is fed
    /// to the same reader, so together they must form one well-formed document.
    /// </summary>
    public void Parse(string a, string c, string d, string e, string f) {
      try {
        directory = a;
        parser = new XmlScriptReader(this, this);
        parser.SetValidating(strict);
        parser.SetNamespaceAware(true);
        bool h = !(c == null);
        if (!h) {
          c = "";
        }
        parser.FileName = c;
        parser.WorkingDirectory = a;
        // Registers the known tag prefixes on the new reader before any input is parsed, so
        // prefixed tags resolve while parsing.
        KeywordNamespace.RegisterPrefixes(parser);
        errors = "";
        scriptText = d;
        h = wrapInRootElement;
        if (h) {
          parser.Parse("<rsb:script xmlns:rsb=\"http://www.melmetro.com/ns?RsbOps/v2/\" xmlns:RSB=\"http://www.melmetro.com/ns?RsbOps/v2/\">");
        }
        h = e != null;
        if (h) {
          parser.Parse(e);
        }
        parser.LineOffset = parser.CurrentLine - 1;
        parser.ColumnOffset = parser.CurrentColumn;

        parser.Parse(d);
        h = f != null;
        if (h) {
          parser.Parse(f);
        }
        h = wrapInRootElement;
        if (h) {
          parser.Parse("</rsb:script>");
        }
        // Errors gathered by the callbacks are raised only after the whole input, including the
        // closing wrapper tag, has been parsed.
        h = errors.Equals("");
        if (!h) {
          throw new LogException("rsb:parse", "\n" + errors);
        }
        SelectRoot();
        h = rootElement != null;
        if (!h) {
          throw new LogException("rsb:parse", "The RSBScript being parsed is not a well structured XML document.");
        }
      }catch (System.Exception g) {
        // Every failure, including the LogExceptions thrown above, is wrapped again here together
        // with the gathered errors and the formatted exception.
        throw new LogException("rsb:parse", "\n" + errors + "\n " + ExceptionText.Format(g));
      }
    }

    /// <summary>
    /// Moves the reader to the document root and takes its handler as the root block. A handler of
    /// another type makes the cast throw, and Parse wraps that exception. A null handler leaves
    /// rootElement null, which makes Parse report the document as badly structured.
    /// </summary>
    private void SelectRoot() {
      parser.SelectNode("/");
      rootNode = parser.CurrentNode;
      rootElement = (ScriptBlock) rootNode.Handler;
    }
  }

  // Runtime behavior of the "finally" tag in a RSBScript.
  internal sealed class FinallyNode : IReportSink {
    private ElementNode element;

    private string tagName = null;

    // Ensures that this "finally" tag is placed inside an allowed parent tag.
    public FinallyNode(ElementNode a) {
      // The parent's handler is created first, and the parent's tag name must match one of four
      // keywords; otherwise a MappingException naming the parent is thrown.
      element = a;
      tagName = Definition.GetQualifiedName(a);
      ElementFactory.Create(element.GetParent());
      bool b = AllowedChildRules.Keyword.Matches(element.GetParent().GetName()) || SelectChildRules.Keyword.Matches(element.GetParent().GetName()) || RenderDirective.Keyword.Matches(element.GetParent().GetName()) || ScriptBlock.ScriptTag.Matches(element.GetParent().GetName());
      if (!b) {
        throw new MappingException(GetTagName(), GetTagName() + " is not allowed as a child of " + element.GetParent().GetDisplayName() + ".", element);
      }
    }

    /// <summary>
    /// Runs each child's handler in document order and skips children that have none. A
    /// LogException is reported against this tag and then rethrown, and ExitOperation runs on every
    /// path so entered operations stay paired.
    /// </summary>
    public void Execute2(ExecutionContext a) {
      a.SetPosition(element.Position);
      a.EnterOperation(this);
      try {
        NodeList c = element.GetChildren();
        NodeIterator d = c.Iterator();
        while (d.HasNext()) {
          ElementNode b = (ElementNode) d.Next();
          IReportSink e = (IReportSink) b.Handler;
          bool f = e != null;
          if (f) {
            e.Execute2(a);
          }
        }
      }catch (LogException e) {
        a.ReportError(this, e);
        throw;
      }finally {
        a.ExitOperation(this);
      }
    }

    public string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// Code is generated only for CSharpWriter2; any other writer records the tag as unsupported.
    /// </summary>
    public void GenerateCode(CodeWriter a) {
      bool b = !(a is CSharpWriter2);
      if (!b) {
        WriteCSharp((CSharpWriter2) a);
      }else {
        a.WriteUnsupported(GetTagName());
      }
    }

    // Serializes this "finally" operator and its children.
    private void WriteCSharp(CSharpWriter2 a) {
      // Opens the operation under this tag's name and lets each child that has a handler write its
      // own code.
      a.BeginOperation(GetTagName()).NewLine();
      NodeList b = element.GetChildren();
      NodeIterator d = b.Iterator();
      while (d.HasNext()) {
        ElementNode c = (ElementNode) d.Next();
        IReportSink e = (IReportSink) c.Handler;
        bool f = e != null;
        if (f) {
          e.GenerateCode(a);
        }
      }
    }

    /// <summary>
    /// Registers the tag with no alias names.
    /// </summary>
    internal static KeywordNamespace Definition = new KeywordNamespace("finally", "rsb:finally", "api:finally", new string[] { });
  }

  // Runtime behavior of the "first" tag in a RSBScript.
  internal sealed class FirstNode : IReportSink {
    private ElementNode element;

    private string tagName = null;

    // Ensures that this "first" tag is within a "call" or "enum" tag and has no attributes.
    public FirstNode(ElementNode a) {
      // Unlike FinallyNode, the parent is checked by its handler type rather than its tag name, so
      // the parent's handler must be created first. Any attribute at all is rejected.
      element = a;
      tagName = Definition.GetQualifiedName(a);
      ElementFactory.Create(element.GetParent());
      bool b = element.GetParent().Handler is AllowedChildRules || element.GetParent().Handler is TableElement;
      if (!b) {
        throw new MappingException(GetTagName(), GetTagName() + " can only be within " + KeywordNamespace.Qualify(GetTagName(), "call") + " or " + KeywordNamespace.Qualify(GetTagName(), "enum") + ".", element);
      }
      b = a.Attributes == null || a.Attributes.Count() == 0;
      if (!b) {
        throw new MappingException(GetTagName(), GetTagName() + " should not have any attributes.", element);
      }
    }

    /// <summary>
    /// Follows the same enter, run children, report and exit sequence as FinallyNode.Execute2.
    /// </summary>
    public void Execute2(ExecutionContext a) {
      a.SetPosition(element.Position);
      a.EnterOperation(this);
      try {
        NodeList c = element.GetChildren();
        NodeIterator d = c.Iterator();
        while (d.HasNext()) {
          ElementNode b = (ElementNode) d.Next();
          IReportSink e = (IReportSink) b.Handler;
          bool f = e != null;
          if (f) {
            e.Execute2(a);
          }
        }
      }catch (LogException e) {
        a.ReportError(this, e);
        throw;
      }finally {
        a.ExitOperation(this);
      }
    }

    public string GetTagName() {
      string a = tagName;
      return a;
    }

    public void GenerateCode(CodeWriter a) {
      bool b = !(a is CSharpWriter2);
      if (!b) {
        WriteCSharp((CSharpWriter2) a);
      }else {
        a.WriteUnsupported(GetTagName());
      }
    }

    // Serializes this "first" operator and its children.
    private void WriteCSharp(CSharpWriter2 a) {
      a.BeginOperation(GetTagName()).NewLine();
      NodeList b = element.GetChildren();
      NodeIterator d = b.Iterator();
      while (d.HasNext()) {
        ElementNode c = (ElementNode) d.Next();
        IReportSink e = (IReportSink) c.Handler;
        bool f = e != null;
        if (f) {
          e.GenerateCode(a);
        }
      }
    }

    internal static KeywordNamespace Definition = new KeywordNamespace("first", "rsb:first", "api:first", new string[] { });
  }

  // Writes the results of a call as an HTML table.
  internal sealed class HtmlResponseWriter : RecordSchema {
    /// <summary>
    /// Whether a &lt;table&gt; has been written. WriteEnd closes the table only when this is set.
    /// </summary>
    private bool tableOpen = false;

    private bool excludeNonRss = false;

    /// <summary>
    /// Ensures the head is written once, by whichever of WriteItem, WriteEnd or WriteError runs
    /// first.
    /// </summary>
    private bool documentStarted = false;

    /// <summary>
    /// Stays null until the first item. WriteItem then creates the list and BuildHeaderRow fills
    /// it, so every later row uses the columns and order chosen from the first item.
    /// </summary>
    private NodeList columns = null;

    private NodeList names = null;

    /// <summary>
    /// Collects HTML until FlushOutput writes it out and replaces it with an empty buffer.
    /// </summary>
    private CharBuffer buffer = new CharBuffer();

    // Produces the header row and records the columns that are written.
    private string BuildHeaderRow(CallParams a) {
      CharBuffer c = new CharBuffer();
      c.Append("<tr>");
      int f;
      string h;
      ItemReference l;
      string n;
      bool o = useColumnList;
      if (o) {
        names = GetColumnNames();
      }else {
        names = a.GetAttributeNames(null, false);
      }
      o = names.Count() > 0;
      if (o) {
        names.Sort();
      }
      for (f = 0; f < names.Count(); f++) {
        h = (string) names.Get(f);
        l = NameCheck.ParseReference(h);
        o = l != null && (l.Prefix == null || !l.Prefix.Equals("rss") || !excludeNonRss);
        if (o) {
          o = ColumnFilter.Count() <= 0 || ColumnFilter.ContainsKey(l.Name) || ColumnFilter.ContainsKey("*");
          if (o) {
            columns.Add(h);
            AppendHeader(c, l);
          }
        }
      }
      c.Append("");
      n = c.ToString();
      return n;
    }

    // Writes a header cell.
    private void AppendHeader(CharBuffer a, ItemReference c) {
      string d = c.Name;
      bool f = useRawNames;
      if (!f) {
        d = ExpressionUtil.IfEmpty(GetDisplayName(c.Name), d);
      }
      a.Append("<th>").Append(ExpressionUtil.HtmlEncode(d)).Append("");
    }

    // Produces a row from a set of values.
    private string BuildRow(CallParams a) {
      CharBuffer c = new CharBuffer();
      c.Append("<tr>");
      int d;
      String f, l;

      for (d = 0; ((columns != null) && (d < columns.Count())); d++) {
        f = (String) columns.Get(d);
        l = GetColumnValue(a, f);
        c.Append("<td>").Append(ExpressionUtil.HtmlEncode(l)).Append("");
      }
      c.Append("");
      return c.ToString();
    }

    // Returns the formatted value of a column, handling multi-valued columns.
    private string GetColumnValue(CallParams a, string c) {
      string d = GetFormat(c);
      string f = JoinValues(a.GetAttributeValues(c, true));
      string l;
      bool n = NameCheck.IsEmpty(d) || NameCheck.IsEmpty(f);
      if (!n) {
        f = RecordSchema.ApplyFormat(f, d);
      }
      l = f;
      return l;
    }

    // Writes the beginning of the HTML document.
    private void WriteDocumentStart(ExecutionContext a) {
      string c = null;
      buffer.Append("");
      buffer.Append("<head>\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf8\" />");
      bool d = true;
      CallParams f;
      bool n = a != null;
      if (n) {
        f = a.GetItem("_profile");
        n = f != null;
        if (n) {
          try {
            c = NameCheck.Normalize(f.GetText(""));
            n = c != null;
            if (n) {
              d = false;
              buffer.Append("<link href=\"" + ExpressionUtil.HtmlEncode(c) + "\" rel=\"stylesheet\" type=\"text/css\"></link>");
            }
          }catch (System.Exception) {
          }
        }
      }
      n = d;
      if (n) {
        buffer.Append("<style>table, td, th { font-family:verdana, arial; font-size:.85em; padding: 3; border:1px solid gainsboro; border-collapse: collapse} </style>\n");
      }
      buffer.Append("</head>\n");
      buffer.Append("<body>\n");
    }

    /// <summary>
    /// The head, the table opening and the header row are each written once; the header is built
    /// only from the first item. Each item is flushed right away, so rows stream to the response
    /// one by one.
    /// </summary>
    public override void WriteItem(ExecutionContext a, CallParams c) {
      bool d = documentStarted;
      if (!d) {
        WriteDocumentStart(a);
        documentStarted = true;
      }
      d = tableOpen;
      if (!d) {
        buffer.Append("<table>");
        tableOpen = true;
      }
      d = columns != null;
      if (!d) {
        columns = new NodeList();
        buffer.Append(BuildHeaderRow(c));
      }
      buffer.Append(BuildRow(c));
      FlushOutput(a);
    }

    // Closes the table and writes the end of the HTML document.
    public override void WriteEnd(ExecutionContext a) {
      bool c = documentStarted;
      if (!c) {
        WriteDocumentStart(a);
        documentStarted = true;
      }
      c = tableOpen;
      if (c) {
        buffer.Append("</table>");
      }
      tableOpen = false;
      buffer.Append("</body>\n");
      buffer.Append("");
      FlushOutput(a);
    }

    // Writes the buffered HTML to the response and clears the buffer.
    protected internal void FlushOutput(ExecutionContext a) {
      try {
        byte[] c = TextEncoding2.GetBytes(buffer.ToString());
        bool f = a.ResponseStream != null;
        if (f) {
          a.ResponseStream.Write(c);
          a.ResponseStream.Flush();
        }
        buffer = new CharBuffer();
      }catch (System.Exception d) {
        throw new LogException("rsb:html_repsonse", "Unable to write HTML to the response." + "The write failed because of the following error." + ExceptionText.Format(d));
      }
    }

    // Returns the values of a column as they should be printed.
    private string JoinValues(NodeList a) {
      string c = "";
      int d;
      string f;
      bool l = a != null;
      if (l) {
        l = a.Count() == 1;
        if (l) {
          c = NameCheck.Normalize((string) a.Get(0));
        } else {
          for (d = 0; d < a.Count(); d++) {
            l = d == 0;
            if (!l) {
              c = c + ',';
            }
            string o = c;
            string q = (string) a.Get(d);
            char[] n = new char[] { ',' };

            c = o + NameCheck.Escape(q, n, '/');
          }
        }
      }
      f = c;
      return f;
    }

    /// <summary>
    /// Opens the document and table when needed, then writes a header row and a row with the error
    /// source and base message, both normalized and HTML-encoded. The table is left open; WriteEnd
    /// closes it.
    /// </summary>
    public override void WriteError(ExecutionContext a, LogException c) {
      string d = "";
      d += c.GetBaseMessage();
      bool f = documentStarted;
      if (!f) {
        WriteDocumentStart(a);
        documentStarted = true;
      }
      f = tableOpen;
      if (!f) {
        buffer.Append("<table>\n");
        tableOpen = true;
      }
      buffer.Append("<tr><td>Error Code</td><td>Error Description</td></tr>\n");
      buffer.Append("<tr><td>" + ExpressionUtil.HtmlEncode(NameCheck.Normalize(c.GetSource())) + "</td>");
      buffer.Append("<td>" + ExpressionUtil.HtmlEncode(NameCheck.Normalize(d)) + "</td></tr>");
      FlushOutput(a);
    }

    /// <summary>
    /// The base class runs first. The Content-Type header is set only when the context has a
    /// response, and the "ex_non_rss" setting turns on the column exclusion used in BuildHeaderRow.
    /// </summary>
    public override void WriteBegin(ExecutionContext a) {
      base.WriteBegin(a);
      bool c = a.GetResponse("") != null;
      if (c) {
        a.GetResponse("").SetHeader("Content-Type", "text/html");
      }
      c = NameCheck.HasOption("ex_non_rss", a.Settings);
      if (c) {
        excludeNonRss = true;
      }
    }
  }
  #region RSBScript Tags Handled at Runtime
  /// <summary>
  ///  <p>This class provides the behavior of the "equals" rsb:test in a RSBScript.</p>
  /// </summary>
  internal sealed class EqualsCondition : IfElement {
    // Tag name for the rsb:test.
    internal static KeywordNamespace Definition;

    private string tagName = null;

    // Reads the attributes and ensures that 'attr' and 'value' are given.
    public EqualsCondition(ElementNode a) {
      // Attribute names match without regard to case, and unknown names raise a MappingException.
      // If an attribute is repeated, its later value overwrites the earlier one.
      sourceElement = a;
      tagName = Definition.GetQualifiedName(a);
      elseElement = null;
      string d = null;
      NodeIterator f = sourceElement.Attributes.Iterator();
      while (f.HasNext()) {
        AttributeNode g = (AttributeNode) f.Next();
        string h = g.GetName();
        string l = g.GetValue();
        bool m = StringUtil2.EqualsIgnoreCase(h, "attr");
        if (m) {
          attrExpression = new FormatTemplate(l, sourceElement);
        }else {
          m = StringUtil2.EqualsIgnoreCase(h, "action");
          if (m) {
            actionName = l;
          }else {
            m = StringUtil2.EqualsIgnoreCase(h, "item");
            if (m) {
              itemExpression = new FormatTemplate(l, sourceElement);
            }else {
              m = StringUtil2.EqualsIgnoreCase(h, "value");
              if (m) {
                valueExpression = new FormatTemplate(l, sourceElement);
              }else {
                m = StringUtil2.EqualsIgnoreCase(h, "case");
                if (m) {
                  d = l;
                }else {
                  throw new MappingException(tagName, "Unknown attribute " + h + ".", sourceElement);
                }
              }
            }
          }
        }
      }
      operatorName = "equals";
      // Only the case values "ignore" and "insensitive", in any letter case, select the
      // case-insensitive operator; any other value, or no case attribute, keeps "equals".
      bool n = d != null && (StringUtil2.EqualsIgnoreCase(d, "ignore") || StringUtil2.EqualsIgnoreCase(d, "insensitive"));
      if (n) {
        operatorName = "equalsignorecase";
      }
      // Both attr and value are required; item and action are optional.
      n = attrExpression != null && valueExpression != null;
      if (!n) {
        throw new MappingException(tagName, "Attribute 'attr' and 'value' must be specified for " + tagName + ".", sourceElement);
      }
    }

    public override string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// Registers "equal" as the single alias of the tag.
    /// </summary>
    static EqualsCondition() {
      string c = "equals";
      string d = "rsb:equals";
      string f = "api:equals";
      string[] a = new string[1];
      a[0] = "equal";
      Definition = new KeywordNamespace(c, d, f, a);
    }
  }

  // This class provides the behavior of the "exists" rsb:test in a RSBScript.
  internal sealed class ExistsCondition : IfElement {
    // Tag name for the rsb:test.
    internal static KeywordNamespace Definition;

    private string tagName = null;

    // Reads the attributes and ensures that 'attr' or 'item' is given.
    public ExistsCondition(ElementNode a) {
      // Accepts only attr, action and item, in any letter case.
      sourceElement = a;
      tagName = Definition.GetQualifiedName(a);
      elseElement = null;
      NodeIterator c = sourceElement.Attributes.Iterator();
      while (c.HasNext()) {
        AttributeNode d = (AttributeNode) c.Next();
        string f = d.GetName();
        string g = d.GetValue();
        bool m = StringUtil2.EqualsIgnoreCase(f, "attr");
        if (m) {
          attrExpression = new FormatTemplate(g, sourceElement);
        }else {
          m = StringUtil2.EqualsIgnoreCase(f, "action");
          if (m) {
            actionName = g;
          }else {
            m = StringUtil2.EqualsIgnoreCase(f, "item");
            if (m) {
              itemExpression = new FormatTemplate(g, sourceElement);
            }else {
              throw new MappingException(tagName, "Unknown attribute " + f + ".", sourceElement);
            }
          }
        }
      }
      operatorName = "notnull";
      // Either attr or item is enough, although the message names only attr.
      bool h = attrExpression != null || itemExpression != null;
      if (!h) {
        throw new MappingException(tagName, "Attribute 'attr' must be specified for " + tagName + ".", sourceElement);
      }
    }

    public override string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// Registers "exists" and "notnull" as aliases of the "exist" tag.
    /// </summary>
    static ExistsCondition() {
      string c = "exist";
      string d = "rsb:exist";
      string f = "api:exist";
      string[] a = new string[2];
      a[0] = "exists";
      a[1] = "notnull";
      Definition = new KeywordNamespace(c, d, f, a);
    }
  }

  // This class provides the behavior of the "notequals" rsb:test in a RSBScript.
  internal sealed class NotEqualsCondition : IfElement {
    // Tag name for the rsb:test.
    internal static KeywordNamespace Definition;

    private string tagName = null;

    // Reads the attributes and ensures that 'attr' and 'value' are given.
    public NotEqualsCondition(ElementNode a) {
      // Same attribute handling as EqualsCondition, with "notequals" as the operator and
      // "notequalsignorecase" when the case attribute is "ignore" or "insensitive".
      sourceElement = a;
      tagName = Definition.GetQualifiedName(a);
      elseElement = null;
      string d = null;
      NodeIterator f = sourceElement.Attributes.Iterator();
      while (f.HasNext()) {
        AttributeNode g = (AttributeNode) f.Next();
        string l = g.GetName();
        string m = g.GetValue();
        bool n = StringUtil2.EqualsIgnoreCase(l, "attr");
        if (n) {
          attrExpression = new FormatTemplate(m, sourceElement);
        }else {
          n = StringUtil2.EqualsIgnoreCase(l, "value");
          if (n) {
            valueExpression = new FormatTemplate(m, sourceElement);
          }else {
            n = StringUtil2.EqualsIgnoreCase(l, "item");
            if (n) {
              itemExpression = new FormatTemplate(m, sourceElement);
            }else {
              n = StringUtil2.EqualsIgnoreCase(l, "action");
              if (n) {
                actionName = m;
              }else {
                n = StringUtil2.EqualsIgnoreCase(l, "case");
                if (n) {
                  d = m;
                }else {
                  throw new MappingException(tagName, "Unknown attribute " + l + ".", sourceElement);
                }
              }
            }
          }
        }
      }
      operatorName = "notequals";
      bool p = d != null && (StringUtil2.EqualsIgnoreCase(d, "ignore") || StringUtil2.EqualsIgnoreCase(d, "insensitive"));
      if (p) {
        operatorName = "notequalsignorecase";
      }
      p = attrExpression != null && valueExpression != null;
      if (!p) {
        throw new MappingException(tagName, "Attribute 'attr' and 'value' must be specified for " + tagName + ".", sourceElement);
      }
    }

    public override string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// Registers "notequal" as the single alias of the tag.
    /// </summary>
    static NotEqualsCondition() {
      string c = "notequals";
      string d = "rsb:notequals";
      string f = "api:notequals";
      string[] a = new string[1];
      a[0] = "notequal";
      Definition = new KeywordNamespace(c, d, f, a);
    }
  }

  // This class provides the behavior of the "notexists" rsb:test in a RSBScript.
  internal sealed class NotExistsCondition : IfElement {
    // Tag name for the rsb:test.
    internal static KeywordNamespace Definition;

    private string tagName = null;

    // Reads the attributes and ensures that 'attr' or 'item' is given.
    public NotExistsCondition(ElementNode a) {
      // Same checks as ExistsCondition, with the "null" operator.
      sourceElement = a;
      tagName = Definition.GetQualifiedName(a);
      elseElement = null;
      NodeIterator c = sourceElement.Attributes.Iterator();
      while (c.HasNext()) {
        AttributeNode d = (AttributeNode) c.Next();
        string f = d.GetName();
        string g = d.GetValue();
        bool m = StringUtil2.EqualsIgnoreCase(f, "attr");
        if (m) {
          attrExpression = new FormatTemplate(g, sourceElement);
        }else {
          m = StringUtil2.EqualsIgnoreCase(f, "action");
          if (m) {
            actionName = g;
          }else {
            m = StringUtil2.EqualsIgnoreCase(f, "item");
            if (m) {
              itemExpression = new FormatTemplate(g, sourceElement);
            }else {
              throw new MappingException(tagName, "Unknown attribute " + f + ".", sourceElement);
            }
          }
        }
      }
      operatorName = "null";
      bool h = attrExpression != null || itemExpression != null;
      if (!h) {
        throw new MappingException(tagName, "Attribute 'attr' must be specified for " + tagName + ".", sourceElement);
      }
    }

    public override string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// Registers "notexists" and "null" as aliases of the "notexist" tag.
    /// </summary>
    static NotExistsCondition() {
      string c = "notexist";
      string d = "rsb:notexist";
      string f = "api:notexist";
      string[] a = new string[2];
      a[0] = "notexists";
      a[1] = "null";
      Definition = new KeywordNamespace(c, d, f, a);
    }
  }

  // The class provides the behavior of the "import" tag in an RSBScript.
  internal sealed class ImportNode : IReportSink {
    // Tag name for this operator.
    internal static KeywordNamespace Definition = new KeywordNamespace("import", "rsb:import", "api:import", new string[] { });

    /// <summary>
    /// The rendered "lib" attribute that names the library to import; it is required.
    /// </summary>
    private FormatTemplate library = null;

    protected internal ElementNode sourceNode;

    // The "ns" attribute that defines the namespace of this tag.
    private FormatTemplate nsExpression = null;

    // The "prefix" attribute that defines the prefix the imported tags are referred to with.
    private FormatTemplate prefixExpression = null;

    // The cached tag name returned by GetTagName().
    private string tagName = null;

    /// <summary>
    /// Taken from the parser when the tag is built, and used in Execute2 as the last place to look
    /// for the library.
    /// </summary>
    private string workingDirectory = null;

    // Reads the "lib", "prefix" and "ns" attributes.
    public ImportNode(ElementNode a) {
      // The parent's handler is created before this tag's own attributes are read.
      sourceNode = a;
      tagName = Definition.GetQualifiedName(a);
      workingDirectory = sourceNode.Parser.WorkingDirectory;
      ElementFactory.Create(a.GetParent());
      NodeIterator b = sourceNode.Attributes.Iterator();
      while (b.HasNext()) {
        AttributeNode c = (AttributeNode) b.Next();
        string d = c.GetName();
        string e = c.GetValue();
        bool g = StringUtil2.EqualsIgnoreCase(d, "lib");
        if (g) {
          library = new FormatTemplate(e, sourceNode);
        }else {
          g = StringUtil2.EqualsIgnoreCase(d, "prefix");
          if (g) {
            prefixExpression = new FormatTemplate(e, sourceNode);
          }else {
            g = StringUtil2.EqualsIgnoreCase(d, "ns");
            if (g) {
              nsExpression = new FormatTemplate(e, sourceNode);
            }else {
              throw new MappingException(GetTagName(), "Unknown attribute " + d + ".", sourceNode);
            }
          }
        }
      }
      bool f = library != null;
      if (!f) {
        throw new MappingException(GetTagName(), "Attribute 'lib' must be specified for " + GetTagName() + ".", sourceNode);
      }
      // A prefix needs a namespace, but a namespace may be given without a prefix.
      f = prefixExpression == null || nsExpression != null;
      if (!f) {
        throw new MappingException(GetTagName(), "Attribute 'ns' must be specified with the 'prefix' attribute in " + GetTagName() + ".", sourceNode);
      }
    }

    // Resolves the library path and imports the library.
    public void Execute2(ExecutionContext a) {
      // A rooted path is used as it is. Otherwise the library is looked for under the base
      // directory, then, if the path contains '~', through ResolvePath, then under the working
      // directory; each place is tried as written and then with ".dll" added. For example, "Tools"
      // with only Tools.dll in the base directory resolves to that file. If nothing is found, the
      // rendered string is passed on unchanged.
      string b = library.Render(a);
      bool d = ExpressionUtil.IsRooted(b);
      if (!d) {
        string c = ExpressionUtil.CombinePath(a.Settings.BaseDirectory, b);
        if (ExpressionUtil.FileExists(c)) {
          b = c;
        }else if (ExpressionUtil.FileExists(c + ".dll")) {
          b = c + ".dll";
        }else {
          bool found = false;
          d = b.IndexOf('~') != -1;
          if (d) {
            c = NameCheck.ResolvePath(a, b);
            if (ExpressionUtil.FileExists(c)) {
              b = c;
              found = true;
            }else if (ExpressionUtil.FileExists(c + ".dll")) {
              b = c + ".dll";
              found = true;
            }
          }
          if (!found) {
            c = ExpressionUtil.CombinePath(workingDirectory, b);
            if (ExpressionUtil.FileExists(c)) {
              b = c;
            }else if (ExpressionUtil.FileExists(c + ".dll")) {
              b = c + ".dll";
            }
          }
        }
      }
      // The ns and prefix templates are rendered only when present, otherwise null is passed for
      // them.
      a.GetImporter().ImportLibrary(b, nsExpression != null ? nsExpression.Render(a) : null, prefixExpression != null ? prefixExpression.Render(a) : null);
    }

    public string GetTagName() {
      string a = tagName;
      return a;
    }

    /// <summary>
    /// No code is generated for this tag on any writer.
    /// </summary>
    public void GenerateCode(CodeWriter a) {
      a.WriteUnsupported(GetTagName());
    }
  }

  // This class implements the behavior of the "includec" RSBScript tag, which copies a file to the output.
  internal sealed class IncludeNode : IReportSink {
    private ElementNode element;

    // Processing instruction for profiling and debugging.
    private string tagName = null;

    // Tells us which file is being executed.
    private string workingDirectory = null;

    private FormatTemplate fileExpression;

    // Reads the "file" (or "document") attribute.
    public IncludeNode(ElementNode a) {
      // Any attribute whose lower-cased name starts with "file" or "document", such as "File",
      // "filename" or "documentPath", sets the file template; a later match overwrites an earlier
      // one. With none of them, the file template stays null and IncludeFile copies nothing.
      element = a;
      tagName = Definition.GetQualifiedName(a);
      workingDirectory = element.Parser.WorkingDirectory;
      NodeIterator c = element.Attributes.Iterator();
      while (c.HasNext()) {
        AttributeNode e = (AttributeNode) c.Next();
        string f = e.GetName();
        string g = e.GetValue();
        bool h = f.ToLower().StartsWith("file") || f.ToLower().StartsWith("document");
        if (h) {
          fileExpression = new FormatTemplate(g, element);
        }else {
          throw new MappingException(GetTagName(), "Unknown attribute " + f + ".", element);
        }
      }
    }

    /// <summary>
    /// Runs IncludeFile inside the same enter, report and exit sequence that the other tags use.
    /// </summary>
    public void Execute2(ExecutionContext a) {
      a.SetPosition(element.Position);
      a.EnterOperation(this);
      try {
        IncludeFile(this, a);
      }catch (LogException e) {
        a.ReportError(this, e);
        throw;
      }finally {
        a.ExitOperation(this);
      }
    }

    // Copies the named file to the output stream of the context.
    public static void IncludeFile(IncludeNode a, ExecutionContext c) {
      // Returns before rendering anything when the context has no output stream.
      ByteSink e = c.GetOutputStream();
      string f, g;
      ByteSink h;
      IVirtualFileSystem i;
      byte[] l;
      int m;
      bool p = e != null;
      if (!p) {
        return;
      }
      f = a.fileExpression != null ? a.fileExpression.Render(c) : null;
      try {
        p = f != null && !f.Equals("");
        if (p) {
          g = a.workingDirectory;
          // A path containing '~' is resolved through the context; otherwise it is resolved
          // against the working directory when one is known, and left as it is when none is.
          p = f.IndexOf('~') != -1;
          if (p) {
            f = NameCheck.ResolvePath(c, f);
          }else {
            p = g != null;
            if (p) {
              f = NameCheck.ResolveRelativePath(c, g, f);
            }
          }
          h = null;
          try {
            i = new LocalFileSystem(c);
            h = (ByteSink) i.OpenRead(f, "r", false);
            l = new byte[10240];
            // Copies in 10240-byte chunks and writes only the m bytes each read returned, so the
            // last, shorter chunk adds no stale bytes.
            while ((m = h.Read(l, 0, 10240)) > 0) {
              e.Write(TextEncoding2.Slice(l, 0, m));
            }
          }finally {
            // Errors while closing are swallowed so they cannot replace an exception thrown by the
            // copy itself.
            try {
              p = h != null;
              if (p) {
                h.Close();
              }
            }catch (System.Exception) {
            }
          }
        }
      }catch (System.Exception o) {
        // Every failure, including a path that cannot be resolved, is reported as a
        // MappingException that names the file.
        throw new MappingException(a.GetTagName(), "Could not include file " + f + ". " + ExceptionText.Format(o), a.element);
      }
    }

    // Returns the name of the tag as per the namespace and prefix it was imported with.
    public string GetTagName() {
      string a = tagName;
      return a;
    }

    public void GenerateCode(CodeWriter a) {
      bool b = !(a is CSharpWriter2);
      if (!b) {
        WriteCSharp((CSharpWriter2) a);
      }else {
        a.WriteUnsupported(GetTagName());
      }
    }

    // Serializes this operator as a call.
    private void WriteCSharp(CSharpWriter2 a) {
      // Emits a call to RSBIncludecKeyWord.Exec, passing a newly built keyword object that holds
      // the tag name, the file template and a getWorkingDirectory() call, followed by the context.
      // The source location comes first when an element is known.
      bool c = element != null;
      if (c) {
        a.WriteLocation(element).NewLine();
      }
      a.Write("RSBIncludecKeyWord").Write(".Exec(");
      CSharpWriter2 f = a;
      string g = "RSBIncludecKeyWord";
      object[] e = new object[3];
      e[0] = GetTagName();
      e[1] = fileExpression;
      e[2] = "getWorkingDirectory()";
      f.WriteConstructor(g, e).Write(", ");
      a.WriteContext().Write(")").EndStatement();
    }

    // Tag name for the operator.
    internal static KeywordNamespace Definition = new KeywordNamespace("includec", "rsb:includec", "api:includec", new string[] { });
  }
  #endregion
}
