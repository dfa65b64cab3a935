using System;

namespace Licensing
{

	/// <summary>
	/// PushKeyWord class.
	/// <para>
	/// This class implements the push Statement.
	/// </para>
	/// </summary>
	internal sealed class PushDirective : IReportSink
	{

		/// <summary>
		/// Expresses the encoding of the item to be pushed.
		/// </summary>
		private FormatTemplate encoding;

		/// <summary>
		/// Expresses the description of the item to be pushed.
		/// </summary>
		private FormatTemplate description;

		/// <summary>
		/// Expresses the name of the item to be pushed.
		/// </summary>
		private FormatTemplate itemName;

		/// <summary>
		/// Expresses the name of the meta item.
		/// </summary>
		private FormatTemplate metaItem;

		/// <summary>
		/// Expresses the title of the item to be pushed.
		/// </summary>
		private FormatTemplate title;

		/// <summary>
		/// The item to push.
		/// </summary>
		private CallParams item;

		/// <summary>
		/// The element that defines this statement.
		/// </summary>
		private ElementNode element;

		/// <summary>
		/// The qualified name of the keyword.
		/// </summary>
		private string tagName = null;

		/// <summary>
		/// Where to map the items to.
		/// </summary>
		private ItemAction itemAction = null;

		/// <summary>
		/// Construct a new push object.
		/// </summary>
		/// <param name="args"> the parsing call generator </param>
		public PushDirective(ElementNode args)
		{

			this.element = args;

			tagName = Keyword.GetQualifiedName(args);

			for (NodeIterator param = this.element.Attributes.GetIterator(); param.HasNext();)
			{

				AttributeNode p = (AttributeNode)param.Next();

				string k = p.GetName();
				string v = p.GetValue();

				// "item" and "title" must match exactly, ignoring case. desc*, meta* and encod*
				// match by prefix, so a name such as "description" is also accepted.
				if (StringUtil2.EqualsIgnoreCase(k, "item"))
				{

					itemName = new FormatTemplate(v, this.element);

				}
				else if (StringUtil2.EqualsIgnoreCase(k, "title"))
				{

					title = new FormatTemplate(v, this.element);

				}
				else if (k.ToLower().StartsWith("desc"))
				{

					description = new FormatTemplate(v, this.element);

				}
				else if (k.ToLower().StartsWith("meta"))
				{

					metaItem = new FormatTemplate(v, this.element);

				}
				else if (k.ToLower().StartsWith("encod"))
				{

					encoding = new FormatTemplate(v, this.element);

				}
				else
				{

					// Unknown attributes fail when the script is parsed, not when the statement
					// runs.
					throw new MappingException(GetTagName(), "Unknown attribute " + k + ".", this.element);

				}

			}

		}

		/// <summary>
		/// Executes the Push Statement.
		/// </summary>
		/// <param name="context"> the script context </param>
		/// <exception cref="LogException"> is thrown </exception>
		public void Execute2(ExecutionContext context)
		{

			context.SetPosition(this.element.Position);
			context.EnterStatement(this);

			try
			{
				PushItem(this, context);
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
		/// Executes the Push Statement.
		/// </summary>
		/// <param name="pks"> the push statement </param>
		/// <param name="context"> the script context </param>
		/// <exception cref="LogException"> is thrown </exception>
		public static void PushItem(PushDirective pks, ExecutionContext context)
		{

			bool evdefen = false;
			// The encoding template is rendered on every execution. Only the value "evdefen", in
			// any case, sets the flag.
			if (pks.encoding != null && pks.encoding.Render(context).ToLower().Equals("evdefen"))
			{
				evdefen = true;
			}

			if (pks.itemName != null)
			{

				// The found item is stored on the statement itself, which means executions of this
				// statement share that state.
				pks.item = context.FindItem(pks.itemName.Render(context));
				if (pks.item == null)
				{
					// The item name is rendered a second time to build the message, so a template
					// with side effects runs twice.
					throw new MappingException(pks.GetTagName(), "No such item " + pks.itemName.Render(context), pks.element);
				}
				// The polling check is skipped when either feature flag 40 or 41 is enabled.
				if (context.Script.CheckPolling && !(FeatureFlags.IsEnabled(40) || FeatureFlags.IsEnabled(41)))
				{

					CallParams e_old;
					// A clone is taken before Poll, and the clone is what gets pushed, so the
					// pushed item holds the values as they were before polling.
					e_old = CallParams.Clone(pks.item, true);
					pks.item.Poll("*");
					pks.item = e_old;

				}

			}
			else
			{

				// When no item is named, the context's current output item is pushed.
				pks.item = context.GetOutputItem();

			}

			if (evdefen)
			{
				pks.item.SetProperty("_evdefen_description", "true");
			}

			CallParams dup = null;
			if (pks.metaItem != null)
			{
				dup = context.FindItem(pks.metaItem.Render(context));
			}

			if (dup != null)
			{
				// The meta item is pushed only if it resolves. An unresolved meta name is ignored
				// without an error.
				context.PushMetaItem(dup);
			}

			try
			{
				context.FeedItem(pks.item);
			}
			finally
			{
				// PopMetaItem is called only when a push happened and always runs after FeedItem,
				// even if FeedItem throws, which keeps the meta stack balanced.
				if (dup != null)
				{
					context.PopMetaItem();
				}
			}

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
		/// Generates the code of the Push Statement.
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
		/// Generates the C# code of the Push Statement.
		/// </summary>
		/// <param name="w"> the C# source writer </param>
		/// <exception cref="LogException"> is thrown </exception>
		private void GenerateCSharp(CSharpWriter2 w)
		{

			if (this.element != null)
			{
				w.WriteLocation(this.element).NewLine();
			}

			w.Write("RSBPushKeyWord.Exec(");
			w.WriteCall("RSBPushKeyWord", GetTagName(), itemName, title, description, metaItem, encoding);

			NodeList jsonValue = this.element.GetChildren();

			// childCount

			if (jsonValue.Count() > 0)
			{

				// TrimEnd drops the last character WriteCall produced so the children delegate can
				// be added as another argument.
				w.TrimEnd(1).Write("/*@*/) {/*@*/").NewLine().Indent();

				w.Write("/*@*/protected void execChildren/*@*//*#, delegate#*/(RSBIntContext ").Write(w.GetContextName()).Write(") throws RSBException {").NewLine().Indent();

				// statement

				NodeIterator jdbcKeyName = jsonValue.GetIterator();
				while (jdbcKeyName.HasNext())
				{

					ElementNode e = (ElementNode)jdbcKeyName.Next();

					// Child elements that have no statement produce no code.
					IReportSink statement = (IReportSink)e.Statement;
					if (statement != null)
					{
						statement.GenerateCode(w);
					}

				}

				w.Dedent().Write("}").NewLine();

				w.CloseBlock();

				w.Dedent().Write("/*@*/}/*@*//*#)#*/");

			}
			else
			{
				// With no child statements, a null delegate argument is written where the children
				// block would go.
				w.TrimEnd(1).Write("/*#, null#*/)");
			}

			w.Write(", ");
			w.WriteContext().Write(")").EndStatement();

		}

		/// <summary>
		/// The Statement definition.
		/// </summary>
		internal static KeywordNamespace Keyword = new KeywordNamespace("push", "rsb:push", "api:push", new string[0]);

	}

}
