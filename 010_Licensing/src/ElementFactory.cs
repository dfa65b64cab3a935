/*
 * Turns a parsed script element into its keyword handler. The element's name is tested against
 * each handler type's keyword definition in a fixed order, and the first match is constructed. The
 * new handler is stored on the element and, when the parent's handler is an IWriteDispatcher, the
 * element is registered with it as a child. Elements that already carry a handler are left alone,
 * and names outside the rsb: and api: forms raise a MappingException.
 */
namespace Licensing {
	internal sealed class ElementFactory {
		/// <summary>
		/// Returns null without creating anything when element.u is already set. LastOperation
		/// relies on this to make sure a parent has its handler before inspecting it.
		/// </summary>
		public static IReportSink Create(ElementNode element) {
			IReportSink result = null;
			string name = element.X();
			if (element.u == null) {
				// The qualification check runs on h(), while every keyword test below uses the
				// name from X().
				if (KeywordNamespace.IsQualified(element.h())) {
					// Order matters: the first definition whose Matches accepts the name wins, so
					// a name also accepted by a later definition never reaches that later branch.
					if (InfoNode.bpq.Matches(name)) {
						result = new InfoNode(element);
					} else if (PAQ.F.Matches(name)) {
						result = new PAQ(element);
					} else if (PAh.T.Matches(name)) {
						result = new PAh(element);
					} else if (PAe.g.Matches(name)) {
						result = new PAe(element);
					} else if (AllowedChildRules.blb.Matches(name)) {
						result = new AllowedChildRules(element);
					} else if (CheckElement.Keyword2.Matches(name)) {
						result = new CheckElement(element);
					} else if (TableElement.bnr.Matches(name)) {
						result = new TableElement(element);
					} else if (FirstNode.Definition.Matches(name)) {
						result = new FirstNode(element);
					} else if (LastOperation.LastKeyword.Matches(name)) {
						result = new LastOperation(element);
					} else if (BindElement.bsm.Matches(name)) {
						result = new BindElement(element);
					} else if (AllowDirective.r.Matches(name)) {
						result = new AllowDirective(element);
					} else if (IncludeTag.FileNameResolver.Matches(name)) {
						result = new IncludeTag(element);
					} else if (IncludeNode.Definition.Matches(name)) {
						result = new IncludeNode(element);
					} else if (MapNode.Keyword.Matches(name)) {
						result = new MapNode(element);
					} else if (ResponseCache.k.Matches(name)) {
						result = new ResponseCache(element);
					} else if (ElementRules.T.Matches(name)) {
						result = new ElementRules(element);
					} else if (CaseElement.Keyword.Matches(name)) {
						result = new CaseElement(element);
					} else if (RenderDirective.Keyword.Matches(name)) {
						result = new RenderDirective(element);
					} else if (SchemaElement.s.Matches(name)) {
						result = new SchemaElement(element);
					} else if (EqualsCondition.Definition.Matches(name)) {
						result = new EqualsCondition(element);
					} else if (ExistsCondition.Definition.Matches(name)) {
						result = new ExistsCondition(element);
					} else if (NotExistsCondition.Definition.Matches(name)) {
						result = new NotExistsCondition(element);
					} else if (NotEqualsCondition.Definition.Matches(name)) {
						result = new NotEqualsCondition(element);
					} else if (IfElement.Keyword.Matches(name)) {
						result = new IfElement(element);
					} else if (CountElement.j.Matches(name)) {
						result = new CountElement(element);
					} else if (FinallyNode.Definition.Matches(name)) {
						result = new FinallyNode(element);
					} else if (SelectChildRules.e.Matches(name)) {
						result = new SelectChildRules(element);
					} else if (PrintDirective.Keyword.Matches(name)) {
						result = new PrintDirective(element);
					} else if (CatchElement.Keyword.Matches(name)) {
						result = new CatchElement(element);
					} else if (ExpressionElement.g.Matches(name)) {
						result = new ExpressionElement(element);
					} else if (PushDirective.Keyword.Matches(name)) {
						bool hasOperation = false;
						PIN attributes = element.l.Y();

						while (attributes.cm()) {
							AttributeNode attribute = (AttributeNode)attributes.OZ();
							string attributeName = attribute.q();
							if (attributeName.ToLower().StartsWith("op")) {
								hasOperation = true;
								break;
							}
						}
						if (hasOperation) {
							AllowedChildRules rules = new AllowedChildRules(element);
							rules.p(true);
							result = rules;
						} else {
							result = new PushDirective(element);
						}
					} else if (MatchNode.Keyword.Matches(name)) {
						result = new MatchNode(element);
					} else if (ReturnElement.v.Matches(name)) {
						result = new ReturnElement(element);
					} else if (ScriptElement.t.Matches(name)) {
						result = new ScriptElement(element);
					} else if (ScriptBlock.ScriptTag.Matches(name)) {
						result = new ScriptBlock(element);
					} else if (ImportNode.Definition.Matches(name)) {
						result = new ImportNode(element);
					} else if (ChoiceElement.o.Matches(name)) {
						result = new ChoiceElement(element);
					} else if (ConfigStore.J().ContainsKey(name)) {
						result = new ImportElement(element);
					} else {
						throw new MappingException("rsb:parse", "Could not recognize the keyword '" + name
							+ "'. Please verify the keyword name.", element);
					}
					// The handler is stored before the parent is notified, so the parent's
					// AddChild sees an element whose u is already filled in.
					element.u = result;
					if (element.J() != null && element.J().u is IWriteDispatcher) {
						((IWriteDispatcher)element.J().u).AddChild(element);
					}
				} else {
					// Reached when h() starts with neither "rsb:" nor "api:"; the message quotes
					// h() rather than the local name.
					throw new MappingException("rsb:parse", "Could not recognize the keyword '" + element.h()
						+ "'. Please verify the keyword name.", element);
				}
			}
			return result;
		}
	}
}
