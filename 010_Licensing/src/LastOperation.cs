/*
 * Handler for the "last" keyword. On construction it requires its parent's handler to be
 * AllowedChildRules or TableElement and forbids attributes. At run time it executes its child
 * elements in order between context.o(this) and context.J(this). In code generation it emits its
 * children for a CSharpWriter2 and otherwise writes its tag name.
 */
namespace Licensing {
	/// <summary>
	/// The "last" element; it may only appear within a call or an enum and has no attributes.
	/// </summary>
	internal sealed class LastOperation : IReportSink {
		private ElementNode element;
		private string tagName = null;

		public LastOperation(ElementNode node) {
			element = node;
			this.tagName = LastKeyword.GetQualifiedName(node);
			// Makes sure the parent's handler exists before it is inspected; ElementFactory.Create
			// leaves an element that already has one untouched.
			ElementFactory.Create(element.J());
			if (!(element.J().u is AllowedChildRules || element.J().u is TableElement)) {
				throw new MappingException(GetTagName(), GetTagName() + " can only be within " + KeywordNamespace.Qualify(GetTagName(), "call")
					+ " or " + KeywordNamespace.Qualify(GetTagName(), "enum") + ".", element);
			}
			if (node.l != null && node.l.g() != 0) {
				throw new MappingException(GetTagName(), GetTagName() + " should not have any attributes.", element);
			}
		}

		public void Execute2(ExecutionContext context) {
			context.mg(element.bzw);
			context.o(this);
			// J(this) in finally runs on every exit, and a LogException is first reported through
			// context.M with this handler before being rethrown.
			try {
				NodeList children = element.n();
				PIN iterator = children.Y();
				while (iterator.cm()) {
					ElementNode child = (ElementNode)iterator.OZ();
					// Children without a handler are skipped.
					IReportSink handler = (IReportSink)child.u;
					if (handler != null) {
						handler.Execute2(context);
					}
				}
			}
			catch (LogException error) {
				context.M((IReportSink)this, error);
				throw;
			}
			finally {
				context.J(this);
			}
		}

		public string GetTagName() { return this.tagName; }

		public void GenerateCode(CodeWriter writer) {
			if (writer is CSharpWriter2) {
				WriteChildren((CSharpWriter2)writer);
			} else {
				writer.o(GetTagName());
			}
		}

		private void WriteChildren(CSharpWriter2 writer) {
			writer.M(GetTagName()).a();

			NodeList children = element.n();
			PIN iterator = children.Y();
			while (iterator.cm()) {
				ElementNode child = (ElementNode)iterator.OZ();
				IReportSink handler = (IReportSink)child.u;
				if (handler != null) {
					handler.GenerateCode(writer);
				}
			}
		}

		internal static KeywordNamespace LastKeyword = new KeywordNamespace("last", "rsb:last", "api:last");
	}
}
