using System;
using System.IO;

namespace Licensing
{

	/// <summary>
	/// RenderKeyWord class.
	/// <para>
	/// This class implements the render Statement.
	/// </para>
	/// </summary>
	internal sealed class RenderDirective : IReportSink, IWriteDispatcher, IResponseSink
	{

		/// <summary>
		/// The element that defines this statement.
		/// </summary>
		private ElementNode element;

		/// <summary>
		/// The items passed to the rendered template as input.
		/// </summary>
		private FormatTemplate input;

		/// <summary>
		/// The items that will receive the output.
		/// </summary>
		private FormatTemplate output;

		/// <summary>
		/// The attribute that receives the rendered results.
		/// </summary>
		private FormatTemplate saveTo;

		/// <summary>
		/// The qualified name of the keyword.
		/// </summary>
		private string tagName = null;

		/// <summary>
		/// The name of the script to render.
		/// </summary>
		private FormatTemplate template = null;

		/// <summary>
		/// The contents of the script to render.
		/// </summary>
		private FormatTemplate templateData = null;

		/// <summary>
		/// The name of the file that receives the rendered output.
		/// </summary>
		private FormatTemplate outputFile = null;

		/// <summary>
		/// The block of code to execute after rendering.
		/// </summary>
		internal FinallyNode FinallyBlock = null;

		/// <summary>
		/// The child statements (each of catch blocks).
		/// </summary>
		private NodeList catches = new NodeList();

		/// <summary>
		/// The error message.
		/// </summary>
		private string error = null;

		/// <summary>
		/// The uncaught exception, if any.
		/// </summary>
		private LogException pendingException = null;

		/// <summary>
		/// The input item.
		/// </summary>
		private CallParams inputItem = new CallParams("rsb:render input item");

		/// <summary>
		/// The error handling option.
		/// </summary>
		private string onError = null;

		/// <summary>
		/// The working directory.
		/// </summary>
		private string workingDirectory = null;

		/// <summary>
		/// Whether to execute in local mode.
		/// </summary>
		private bool runLocal = true;

		/// <summary>
		/// The delegate that runs the finally block.
		/// </summary>
		private ItemAction finallyAction = null;

		/// <summary>
		/// The delegate for handling exceptions.
		/// </summary>
		private FilterDelegate catchHandler = null;

		/// <summary>
		/// Construct a new render object.
		/// </summary>
		/// <param name="args"> the parsing call generator </param>
		public RenderDirective(ElementNode args)
		{

			this.element = args;

			tagName = Keyword.GetQualifiedName(args);

			// Relative template and output paths resolve against the directory of the script that
			// contains this statement.
			this.workingDirectory = this.element.Source.Directory;

			catches = new NodeList();

			for (NodeIterator param = args.Attributes.GetIterator(); param.HasNext();)
			{

				AttributeNode p = (AttributeNode)param.Next();

				string k = p.GetName();
				string v = p.GetValue();

				if (StringUtil2.EqualsIgnoreCase(k, "templatedata"))
				{

					// contents will be a dynamic object
					templateData = new FormatTemplate(v, this.element);

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "in") || StringUtil2.EqualsIgnoreCase(k, "input"))
				{

					input = new FormatTemplate(v, this.element);

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "out") || StringUtil2.EqualsIgnoreCase(k, "output"))
				{

					this.output = new FormatTemplate(v, this.element);

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "to"))
				{

					saveTo = new FormatTemplate(v, this.element);

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "saveas"))
				{

					outputFile = new FormatTemplate(v, this.element);

				}
				else if (k.StartsWith("runlocal"))
				{

					// Only "true" or "1", in any case, turn local mode on; any other value turns
					// it off. The prefix match on the name is case-sensitive.
					runLocal = v.ToLower().Equals("true") || v.ToLower().Equals("1");

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "onerror"))
				{

					onError = v;

				}
				else if (k.ToLower().StartsWith("template"))
				{

					// The "template" prefix is tested only after "templatedata" has already been
					// matched, so "templatedata" never lands in this branch.
					this.template = new FormatTemplate(v, this.element);

				}
				else
				{

					throw new MappingException(GetTagName(), "Unknown keyword parameter " + k + ".", this.element);

				}

			}

			// Either a template name or inline template data is required.
			if (this.template == null && templateData == null)
			{

				throw new MappingException(GetTagName(), "The parameter template must be specified.", this.element);

			}

			// AddChild sets error when it sees an unsupported child. That error is raised here,
			// when the constructor finishes.
			if (error != null)
			{

				throw new MappingException(GetTagName(), error, this.element);

			}

		}

		/// <summary>
		/// Executes the Render Statement.
		/// </summary>
		/// <param name="context"> the script context </param>
		/// <exception cref="LogException"> is thrown </exception>
		public void Execute2(ExecutionContext context)
		{

			context.SetPosition(this.element.Position);
			context.EnterStatement(this);

			try
			{
				RenderTemplate(this, context);
			}
			catch (LogException et)
			{

				context.OnError(this, et);
				throw;

			}
			finally
			{
				context.LeaveStatement(this);
			}

		}

		/// <summary>
		/// Executes the Render Statement.
		/// </summary>
		/// <param name="rks"> the render statement </param>
		/// <param name="context"> the script context </param>
		/// <exception cref="LogException"> is thrown </exception>
		public static void RenderTemplate(RenderDirective rks, ExecutionContext context)
		{

			ExecutionContext i;

			i = context;

			ExecutionContext cs = null;

			ByteSink outStream = null;

			IRequestHandler pcn;

			try
			{

				// The template is loaded before the depth check, so loading errors still surface
				// even when the call stack is already deep.
				pcn = rks.LoadTemplate(context);

				// require that the context depth hasn't gone too
				// deep. This occurs if a template references the
				// same template template causing an infinite
				// loop.

				if (context.Script.CallStack.Size() > 200)
				{
					// More than 200 nested renders is taken to mean a template includes itself,
					// directly or indirectly.
					throw new MappingException(rks.GetTagName(), "Unable to render template because scripts circular references.", rks.element);
				}

				if (rks.outputFile != null)
				{

					string wkdir;

					wkdir = rks.workingDirectory;

					string fname = NameCheck.ResolvePath(context, wkdir, rks.outputFile.Render(context));

					try
					{

						// The saveas file becomes the child context's output, so the rendered
						// output goes to the file and not to the response.
						outStream = new FileTemplateReader(fname);

					}
					catch (System.IO.FileNotFoundException fnfe)
					{

						throw new MappingException(rks.GetTagName(), "Unable to render template because: " + fnfe.Message + ".", rks.element);

					}

					cs = context.CreateChild(rks, null, outStream);

				}
				else if (rks.saveTo != null || (rks.onError != null && ExpressionUtil.ContainsWord(rks.onError, "clear")))
				{

					// save as feed data

					outStream = new MemoryOutput();

					// Output is captured in memory when it is to be saved to an attribute, or when
					// onerror contains "clear". In the "clear" case, output from a failed render
					// is never copied to the response.
					cs = context.CreateChild(rks, null, outStream);

				}
				else
				{

					// With no capture requested, the child writes directly to the parent's
					// response stream.
					cs = context.CreateChild(rks, null, i.GetResponseOutput());

				}
				// Attach these objects to get the behaviors of the previous script.
				cs.Script = i.Script;
				cs.Session = i.Session;

				// Map parameters
				for (int j = 0; j < cs.Script.ParameterNames.Count(); j++)
				{

					// Parameter names are read from context.Script, which is the same script
					// object just assigned to cs.Script.
					string param = (string)context.Script.ParameterNames.Get(j);
					// Only parameters that have a non-null value in the parent are copied, so
					// missing parameters stay unset in the child.
					if (i.Variables.Get(param) != null)
					{
						cs.Variables.Set(param, i.Variables.Get(param));
					}

				}

				CallParams obj = cs.GetLocalItem("_input");
				// Defaults parsed from the template name are copied first, and listed input items
				// are copied after them, so an input item overrides a default of the same name.
				obj.CopyFrom(rks.inputItem);

				if (rks.input != null)
				{
					NodeList seq = NameCheck.SplitList(ExpressionUtil.Normalize(rks.input.Render(context)), null);
					for (int j = 0; j < seq.Count(); j++)
					{
						CallParams item = context.FindItem((string)seq.Get(j));
						if (item == null)
						{
							// Every listed input item must exist; a missing name stops the render
							// before it executes.
							throw new MappingException(rks.GetTagName(), "Item " + (string)seq.Get(j) + " used as an input item does not exist.", rks.element);
						}
						obj.CopyFrom(item);
					}
				}

				if (rks.output != null)
				{
					NodeList seq = NameCheck.SplitList(ExpressionUtil.Normalize(rks.output.Render(context)), null);
					for (int j = 0; j < seq.Count(); j++)
					{
						CallParams item = i.ResolveItem((string)seq.Get(j));
						// Output items are bound in the child under their own names, so the child
						// writes directly into the parent's items.
						cs.Variables.Set(item.Name, item);
					}
				}

				// The template's root is pushed before it executes and popped in the finally
				// block, which keeps the depth check accurate.
				context.Script.CallStack.Push(pcn.GetRootElement());

				try
				{

					pcn.Execute(cs);

					// Save captured output.
					if ((outStream is MemoryOutput))
					{

						byte[] data;

						data = ((MemoryOutput)outStream).ToArray();
						try
						{
							// Captured output is saved only after a successful execute. Empty
							// output leaves both the response and the target attribute untouched.
							if (data != null && data.Length > 0)
							{
								if (rks.saveTo == null)
								{
									// No 'to' parameter specified. Save to local feed data.
									i.GetResponseOutput().Write(data);
								}
								else
								{
									// 'to' parameter specified. Save data to a dynamic object.
									string to;

									to = rks.saveTo.Render(context);

									int idx;

									idx = to.IndexOf('.');

									CallParams obj2 = null;
									// When the target has the form "item.attr", the named item is
									// used. A bare name, or one that starts with '.', targets the
									// output item.
									if (idx > 0)
									{
										obj2 = context.ResolveItem(StringUtil2.Substring(to, 0, idx));
										to = StringUtil2.SubstringFrom(to, idx + 1);
									}
									else
									{
										obj2 = context.GetOutputItem();
									}

									obj2.SetAttribute(to, TextEncoding2.FromBytes(data));
								}
							}
						}
						catch (System.Exception e)
						{
							throw new MappingException(rks.GetTagName(), ExceptionText.GetMessage(e), rks.element);
						}
					}
				}
				catch (RsbBreakSignal)
				{

				}
				catch (LogException et)
				{

					bool r9;
					r9 = false;
					try
					{
						r9 = rks.HandleCatch(et, context);
					}
					catch (LogException et1)
					{
						// If a catch handler throws, its exception replaces the original one.
						rks.pendingException = et1;
					}
					if (!r9 && rks.pendingException == null)
					{
						// When no catch handles the error, the original exception is kept, unless
						// the handler threw its own exception.
						rks.pendingException = et;
					}

				}
				finally
				{
					context.Script.CallStack.Pop();

					try
					{
						// The finally block always runs. The pending exception is cleared before
						// it is rethrown, so the next execution starts clean.
						rks.RunFinally(context);
					}
					finally
					{
						if (rks.pendingException != null)
						{
							LogException s = rks.pendingException;
							rks.pendingException = null;
							throw s;
						}
					}

				}

			}
			finally
			{

				if (outStream != null)
				{
					try
					{
						// Closing the stream cannot hide the render's result; an IOException
						// during close is swallowed.
						outStream.Close();
					}
					catch (IOException ignore)
					{
						// Intentional
					}
				}

			}

		}

		/// <summary>
		/// Execute the finalize statement child statement.
		/// </summary>
		/// <param name="context"> the context </param>
		/// <exception cref="LogException"> if there is an exception </exception>
		protected internal void RunFinally(ExecutionContext context)
		{

			// A compiled delegate, when present, takes priority over the parsed finally block.
			if (finallyAction != null)
			{
				finallyAction(context);
			}
			else if (this.FinallyBlock != null)
			{
				this.FinallyBlock.Execute2(context);
			}

		}

		/// <summary>
		/// Attempts to catch the error using the render catches.
		/// </summary>
		/// <param name="ex"> the exception to catch </param>
		/// <param name="context"> the context with which to catch it </param>
		/// <returns> whether or not to catch the exception </returns>
		/// <exception cref="LogException"> if there is an error like redirect or rollback </exception>
		protected internal bool HandleCatch(LogException ex, ExecutionContext context)
		{

			if (catchHandler != null)
			{
				return catchHandler(ex, context);
			}
			else
			{
				int i;
				for (i = 0; i < catches.Count(); i++)
				{

					CatchElement rbs = (CatchElement)catches.Get(i);

					rbs.SetPendingException(ex);
					// Catches run in declaration order, and the first one that reports the
					// exception caught stops the search.
					rbs.Execute2(context);

					if (rbs.IsCaught())
					{
						return true;
					}

				}
				return false;
			}

		}

		/// <summary>
		/// Get the main content statement to render.
		/// </summary>
		/// <param name="context"> the script context </param>
		/// <returns> the content statement to render </returns>
		/// <exception cref="LogException"> if there is an error reading the content </exception>
		private IRequestHandler LoadTemplate(ExecutionContext context)
		{

			IRequestHandler result = null;

			if (templateData != null)
			{

				// dynamic object to parse.
				string content = templateData.Render(context);
				result = new ScriptProcessor(null);
				((ScriptProcessor)result).Parse(workingDirectory, null, content, null, null);

			}
			else
			{

				string wkdir;
				string fname;

				wkdir = workingDirectory;

				fname = this.template.Render(context);

				bool forceLocal = false;

				if (fname.StartsWith("template://"))
				{
					forceLocal = true;
					fname = StringUtil2.SubstringFrom(fname, "template://".Length);
				}

				if (fname.StartsWith("compiled://"))
				{
					fname = StringUtil2.SubstringFrom(fname, "compiled://".Length);
				}

				string[] rhs = new string[2];

				// The template name may carry extra values; these go into inputItem, and rhs[0]
				// holds the bare file name.
				NameCheck.SplitTemplateName(fname, this.inputItem, rhs);

				fname = rhs[0];

				// spreadsheet templates are always loaded locally.
				if (!forceLocal && fname != null && fname.EndsWith(".xlsx"))
				{
					forceLocal = true;
				}

				// A '~' in the name resolves against the home path and takes priority over the
				// working directory.
				if (fname.IndexOf('~') != -1)
				{
					fname = NameCheck.ResolveHomePath(context, fname);
				}
				else if (wkdir != null)
				{
					fname = NameCheck.ResolvePath(context, wkdir, fname);
				}

				// When not running locally, the child's working directory becomes the template's
				// own directory.
				if (!runLocal)
				{
					wkdir = NameCheck.GetDirectory(fname);
				}

				if (forceLocal)
				{

					result = new ArchiveOperation(fname, wkdir);
					((ArchiveOperation)result).Load();

				}
				else
				{

					try
					{

						// try to find a cached version.
						string alwaysAbsoluteName;

						alwaysAbsoluteName = NameCheck.GetAbsolutePath(fname);
						if (NameCheck.IsEmpty(alwaysAbsoluteName))
						{
							alwaysAbsoluteName = fname;
						}

						string scriptPackageName;

						scriptPackageName = CodeWriter.GetPackageName(alwaysAbsoluteName) + "." + CodeWriter.GetClassName(alwaysAbsoluteName);

						object cachedResult;

						// A compiled version is used only if the cache has an entry. Any lookup
						// failure falls back to parsing the source file.
						cachedResult = context.GetScriptCache().Lookup(scriptPackageName, 5);
						if (cachedResult != null)
						{
							result = context.LoadCompiledScript(scriptPackageName);
							FileSourceOperation.Configure(context, result, wkdir, fname);
						}

					}
					catch (LogException)
					{

						// Either couldn't find it or refresh failed.

					}
					if (result == null)
					{
						result = new ScriptProcessor(fname, wkdir);
						((ScriptProcessor)result).Validate();
					}

				}

			}

			return result;

		}

		/// <summary>
		/// Add a child statement.
		/// </summary>
		/// <param name="seg"> the statement </param>
		public void AddChild(ElementNode seg)
		{

			if (seg.Statement is CatchElement)
			{

				// Catch and finally children are taken out of the element's children, so they are
				// not executed as ordinary body statements.
				this.element.RemoveChild(seg);
				catches.AddElement(seg.Statement);

			}
			else if (seg.Statement is FinallyNode)
			{
				if (this.FinallyBlock == null)
				{
					this.FinallyBlock = (FinallyNode)seg.Statement;
				}
				else
				{
					throw new MappingException(KeywordNamespace.Qualify(GetTagName(), "script"), KeywordNamespace.Qualify(GetTagName(), "finally") + " can not be repeated within a " + KeywordNamespace.Qualify(GetTagName(), "script") + " section.", this.element);
				}
				this.element.RemoveChild(seg);
			}
			else
			{
				// Other children are not rejected at this point; the error is recorded and raised
				// by the constructor.
				this.error = "Only " + KeywordNamespace.Qualify(GetTagName(), "catch") + " or " + KeywordNamespace.Qualify(GetTagName(), "finally") + " may be used within " + GetTagName() + ".";
			}

		}

		/// <summary>
		/// Implements the feed interface that handles a onfeed document.
		/// </summary>
		public void WriteItem(ExecutionContext context, CallParams doc)
		{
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
		/// Generates the code of the Render Statement.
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
		/// Generates the C# code of the Render Statement.
		/// </summary>
		/// <param name="w"> the C# source writer </param>
		/// <exception cref="LogException"> is thrown </exception>
		private void GenerateCSharp(CSharpWriter2 w)
		{

			if (this.element != null)
			{
				w.WriteLocation(this.element).NewLine();
			}

			w.Write("RSBRenderKeyWord.Exec(");
			w.WriteCall("RSBRenderKeyWord", GetTagName(), this.template, templateData, input, this.output, saveTo, outputFile, onError, runLocal, "getWorkingDirectory()");

			if (this.FinallyBlock != null || catches.Count() > 0)
			{

				// Catch and finally delegates are written as extra arguments; any block that is
				// absent gets a null placeholder, so the argument count stays fixed.
				w.TrimEnd(1).Write("/*@*/) {/*@*/").NewLine().Indent();

				if (catches.Count() > 0)
				{

					w.Write("/*@*/protected boolean execCatches/*@*//*#, delegate#*/(RSBException " + w.NewVariable("exr") + ", RSBIntContext ").Write(w.GetContextName()).Write(") throws RSBException {").NewLine().Indent();

					w.Write("boolean ").Write(w.NewVariable("caughtEx")).Write(" = false").EndStatement();

					for (int i = 0; i < catches.Count(); i++)
					{

						CatchElement child = (CatchElement)catches.Get(i);
						child.GenerateCode(w);

					}

					w.Write("return ").Write(w.GetVariable("caughtEx")).EndStatement();

					w.Dedent().Write("}").NewLine();
					w.FreeVariable("caughtEx");
					w.FreeVariable("exr");

					w.CloseBlock();
				}
				else
				{
					w.Write("/*#, null#*/");
				}

				if (this.FinallyBlock != null)
				{

					w.Write("/*@*/protected void execFinally/*@*//*#, delegate#*/(RSBIntContext ").Write(w.GetContextName()).Write(") throws RSBException {").NewLine().Indent();

					this.FinallyBlock.GenerateCode(w);

					w.Dedent().Write("}").NewLine();

					w.CloseBlock();

				}
				else
				{
					w.Write("/*#, null#*/");
				}

				w.Dedent().Write("/*@*/}/*@*//*#)#*/");

			}
			else
			{
				// Without catch or finally, two null delegate arguments are written.
				w.TrimEnd(1).Write("/*#, null, null#*/)");
			}

			w.Write(", ");
			w.WriteContext().Write(")").EndStatement();

		}

		/// <summary>
		/// The Statement Delegate.
		/// </summary>
		internal static KeywordNamespace Keyword = new KeywordNamespace("render", "rsb:render", "api:render", new string[0]);

	}

}
