namespace Licensing
{

	/// <summary>
	/// PrintKeyWord class.
	/// <para>
	/// This class implements the print Statement.
	/// </para>
	/// </summary>
	internal sealed class PrintDirective : IReportSink
	{

		/// <summary>
		/// The parsed template of the contents to print.
		/// </summary>
		private FormatTemplate template;

		/// <summary>
		/// The element that defines this statement.
		/// </summary>
		private ElementNode element;

		/// <summary>
		/// The qualified name of the keyword.
		/// </summary>
		private string tagName = null;

		/// <summary>
		/// The contents to print.
		/// </summary>
		private CharBuffer contents = new CharBuffer();

		/// <summary>
		/// Writes the contents as they are, without evaluating them.
		/// </summary>
		internal bool IsLiteral = false;

		/// <summary>
		/// Whether the output also goes to the feed.
		/// </summary>
		internal bool PrintToFeed = false;

		/// <summary>
		/// Construct a new print object.
		/// </summary>
		/// <param name="args"> the parsing call generator </param>
		public PrintDirective(ElementNode args)
		{

			// Attributes are checked here, at construction, so an unknown attribute fails when the
			// script is parsed rather than when the statement runs.
			element = args;

			tagName = Keyword.GetQualifiedName(args);
			contents.Append(element.InnerText);

			int i = 0;

			for (NodeIterator param = element.Attributes.GetIterator(); param.HasNext();)
			{

				AttributeNode p = (AttributeNode)param.Next();

				string k = p.GetName();
				string v = p.GetValue();

				// Only "printtofeed" and "literal" are accepted, and only the value "true", in any
				// case, turns them on. Any other value leaves the flag false without raising an
				// error.
				if (StringUtil2.EqualsIgnoreCase(k, "printtofeed"))
				{

					PrintToFeed = v.ToLower().Equals("true");

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "literal"))
				{

					IsLiteral = v.ToLower().Equals("true");

				}
				else
				{

					// Any attribute other than the two known names is rejected, even if its value
					// would otherwise be ignored.
					throw new MappingException(GetTagName(), "Unknown attribute \"" + k + "\".", element);

				}

				++i;

			}

		}

		/// <summary>
		/// Append a string to the print buffer.
		/// </summary>
		/// <param name="args"> the string </param>
		internal void AppendText(string args)
		{

			contents.Append(args);

		}

		/// <summary>
		/// Executes the Print Statement.
		/// </summary>
		/// <param name="context"> the context </param>
		/// <exception cref="LogException"> is thrown </exception>
		public void Execute2(ExecutionContext context)
		{

			// The position is set before entering the statement, so an error raised by Emit is
			// reported against this element.
			context.SetPosition(element.Position);
			context.EnterStatement(this);

			try
			{
				Emit(this, context);
			}
			catch (LogException et)
			{

				context.OnError(this, et);
				// The error is reported to the context and then rethrown, so both the context and
				// the caller see it.
				throw;

			}
			finally
			{
				// LeaveStatement runs on every path, which keeps EnterStatement and LeaveStatement
				// paired even when Emit throws.
				context.LeaveStatement(this);
			}

		}

		/// <summary>
		/// Executes the print statement.
		/// </summary>
		/// <param name="pks"> the print statement </param>
		/// <param name="context"> the script context </param>
		/// <exception cref="LogException"> if there is an exception </exception>
		public static void Emit(PrintDirective pks, ExecutionContext context)
		{

			try
			{

				// The bytes are rendered once and that same array goes to the response and, when
				// enabled, to the feed, so both receive identical output.
				byte[] bytes = RenderBytes(pks, context, PrintOptions.AppendNewLine);
				if (bytes == null)
				{
					// A null render means there is nothing to write, and in that case neither sink
					// is touched.
					return;
				}

				ByteSink bw;

				bw = context.GetOutput();
				if (bw != null)
				{
					bw.Write(bytes);
				}

				// Feed output is extra; the response stream is written first whenever it exists.
				if (pks.PrintToFeed)
				{
					if (context.FeedOutput != null)
					{
						context.FeedOutput.Write(bytes);
					}
				}

			}
			catch (System.Exception exception)
			{

				// Every failure, including a LogException from rendering, is rewrapped with this
				// tag and element so the message points at the print statement.
				throw new MappingException(pks.GetTagName(), ExceptionText.GetMessage(exception), pks.element);

			}

		}

		/// <summary>
		/// Get the bytes to write.
		/// </summary>
		/// <param name="pks"> the print statement </param>
		/// <param name="context"> the script context </param>
		/// <param name="endl"> whether there should be a newline written too </param>
		/// <returns> the bytes that were written,
		/// or null if nothing was written </returns>
		/// <exception cref="LogException"> is thrown </exception>
		internal static byte[] RenderBytes(PrintDirective pks, ExecutionContext context, bool endl)
		{

			byte[] bytes = null;
			string str = RenderText(pks, context);
			if (str != null)
			{

				// Whether a newline is added is decided at this point; Emit always asks for one.
				if (endl)
				{
					bytes = TextEncoding2.ToLineBytes(str);
				}
				else
				{
					bytes = TextEncoding2.ToBytes(str);
				}

			}

			return bytes;

		}

		/// <summary>
		/// Get the string to write.
		/// </summary>
		/// <param name="pks"> the print statement </param>
		/// <param name="context"> the script context </param>
		/// <returns> the string to write </returns>
		/// <exception cref="LogException"> is thrown </exception>
		internal static string RenderText(PrintDirective pks, ExecutionContext context)
		{

			string str;

			str = "";
			if (pks.IsLiteral)
			{
				// Literal contents are returned exactly as written, with no formatter evaluation.
				str = pks.contents.ToString();
			}
			else
			{

				// The template is parsed on first use and then cached on the statement, so later
				// executions reuse the same parsed form.
				if (pks.template == null)
				{
					pks.template = new FormatTemplate(pks.contents.ToString(), pks.element, false);
				}
				str = pks.template.Render(context);

			}

			return str;

		}

		// ---------------------------------------------------------------------
		// Accessor Methods
		// ---------------------------------------------------------------------

		/// <summary>
		/// Returns the qualified name of the keyword.
		/// </summary>
		public string GetTagName()
		{

			string s = tagName;
			return s;

		}

		// ---------------------------------------------------------------------
		// Compile Method
		// ---------------------------------------------------------------------

		/// <summary>
		/// Generates the code of the Print Statement.
		/// </summary>
		/// <param name="w"> the source writer </param>
		/// <exception cref="LogException"> is thrown </exception>
		public void GenerateCode(CodeWriter w)
		{

			if (w is CSharpWriter2)
			{
				GenerateCSharp((CSharpWriter2)w);
			}
			else
			{
				w.WriteElement(GetTagName());
			}

		}

		/// <summary>
		/// Generates the C# code of the Print Statement.
		/// </summary>
		/// <param name="w"> the C# source writer </param>
		/// <exception cref="LogException"> is thrown </exception>
		private void GenerateCSharp(CSharpWriter2 w)
		{

			w.WriteComment(contents.ToString()).NewLine();

			int i;

			CharBuffer buffer = contents;
			// Literal text and templates without formatters take the same optimized path, because
			// either one yields a fixed string at compile time.
			bool optimized = IsLiteral;
			if (!optimized)
			{
				FormatTemplate message = new FormatTemplate(buffer.ToString(), element, false);
				if (!message.HasFormatters())
				{
					w.WriteComment("No Dynamic content, the compiled code is optimized.").NewLine();
					optimized = true;
					// With no formatters present, rendering with a null context produces the final
					// text once, and that text is emitted in place of the template.
					buffer = new CharBuffer(message.Render(null));
				}
			}

			// Text up to 32768 characters is emitted as a single string argument. Longer text is
			// split across several appended string statements.
			if (buffer.Length() <= 32768)
			{

				w.Write("RSBPrintKeyWord.Exec(");
				w.WriteCall("RSBPrintKeyWord", GetTagName(), buffer.ToString(), PrintToFeed, optimized).Write(", ");
				w.WriteContext().Write(")").EndStatement();

			}
			else
			{

				StringVariable jsonp4 = new StringVariable();
				jsonp4.Name = w.NewVariable("buffer");

				w.Write("String ").Write(jsonp4.Name).Write(" = \"\"").EndStatement();

				// Each pass emits at most 32768 characters. For example, 70000 characters produce
				// the chunks 0-32768, 32768-65536 and 65536-70000.
				for (i = 0; i < buffer.Length(); i += 32768)
				{

					w.Write(jsonp4.Name).Write(" += ").WriteString(StringUtil2.Slice(buffer, i, System.Math.Min(buffer.Length(), i + 32768))).EndStatement();

				}

				w.Write("RSBPrintKeyWord.Exec(");
				w.WriteCall("RSBPrintKeyWord", GetTagName(), jsonp4, PrintToFeed, optimized).Write(", ");
				w.WriteContext().Write(")").EndStatement();

			}

		}

		/// <summary>
		/// The Statement Delegate.
		/// </summary>
		internal static KeywordNamespace Keyword = new KeywordNamespace("print", "rsb:print", "api:print", new string[0]);

	}

}
