/*
 * Holds one case branch. The constructor validates the element against ElementRules.T, reads the
 * value and match attributes and fixes a match mode. Matches tests a trigger string against the
 * rendered value template under that mode, and Execute2 runs the child keywords. Execute2 never
 * calls Matches and runs the children unconditionally, so testing and executing are separate
 * calls. For C# output only EmitMatch produces code, because GenerateCode with a CSharpWriter2
 * always throws.
 */
using System.Text.RegularExpressions;

namespace Licensing
{
    internal sealed class CaseElement : IReportSink
    {
        internal static readonly KeywordNamespace Keyword = new KeywordNamespace("case", "rsb:case", "api:case");

        /// <summary>
        /// Compiled pattern for regex mode. It is built once in the constructor when the value
        /// template has no formatters; otherwise Matches rebuilds it on every call, so it holds the
        /// last pattern used.
        /// </summary>
        private Regex regex = null;

        private FormatTemplate valueTemplate = null;

        private string tagName = null;
        /// <summary>
        /// One of CASE_STRICT, CASE_GLOB or CASE_REGEX. Matches switches on the literal values 0, 1
        /// and 2, so these constants must keep those numbers.
        /// </summary>
        private int matchMode;

        private ElementNode element;
        public CaseElement(ElementNode value)
        {
            element = value;
            tagName = Keyword.GetQualifiedName(value);
            // Exact matching is the default when no match attribute is given.
            matchMode = CaseElement.CASE_STRICT;

            ElementFactory.Create(element.J());

            bool flag;

            // Construction fails unless ElementRules.T accepts element.J().X(). The error message
            // says the tag "cannot be within" element.J().h().
            flag = ElementRules.T.Matches(element.J().X());
            if (!flag)
            {
                throw new MappingException(GetTagName(), GetTagName() + " cannot be within " + element.J().h() + ".", element);
            }

            PIN it = element.l.Y();
            while(it.cm())
            {
                AttributeNode curPart = (AttributeNode) it.OZ();

                string attrName = curPart.q();
                string attrValue = curPart.u();

                // Attributes other than value and match are rejected. If value occurs twice, the
                // later template replaces the earlier one.
                if (attrName.Equals("value"))
                {
                    valueTemplate = new FormatTemplate(attrValue, element);
                }
                else if (attrName.Equals("match"))
                {
                    if (attrValue.Equals("exact"))
                    {
                        matchMode = CaseElement.CASE_STRICT;
                    }
                    else if (attrValue.Equals("glob"))
                    {
                        matchMode = CaseElement.CASE_GLOB;
                    }
                    else if (attrValue.Equals("regex"))
                    {
                        matchMode = CaseElement.CASE_REGEX;
                    }
                    else
                    {
                        throw new MappingException(GetTagName(), "The attribute match can only take the values exact, glob and regex.", element);
                    }
                }
                else
                {
                    throw new MappingException(GetTagName(), "Unknown attribute " + attrName + ".", element);
                }
            }


            // This check runs after the loop, so attribute order does not matter. A missing value
            // fails even when match is given.
            if (valueTemplate == null)
            {
                throw new MappingException(GetTagName(), "Attribute value must be specified.", element);
            }

            InitRegex();
        }

        internal static readonly int CASE_STRICT = 0; // exact equals to match a value
        internal static readonly int CASE_GLOB = 1; // supports * and ? wildcard patterns
        internal static readonly int CASE_REGEX = 2; // supports java style regular expressions

        private void InitRegex()
        {
            // Pre-compiling is only possible without formatters, because the pattern is rendered
            // here with a null context. Templates with formatters are left for Matches to render
            // on each call.
            if (matchMode == CaseElement.CASE_REGEX
                && !valueTemplate.HasFormatters())
            {
                try
                {
                    regex = new Regex(valueTemplate.Render(null));
                }
                catch (LogException ex)
                {
                    // A LogException raised while building the pattern is rethrown as
                    // MappingException tied to this element, so it surfaces when the element is
                    // built rather than at the first match.
                    throw new MappingException(GetTagName(), ex.GetBaseMessage(), element);
                }
            }
        }

        public void Execute2(ExecutionContext ctx)
        {
            ctx.mg(element.bzw);

            ctx.o(this);

            // A LogException from a child is passed to ctx.M and then rethrown unchanged.
            // ctx.J(this) in the finally runs on every exit.
            try
            {
                NodeList reqKeyWords = element.n();
                PIN it = reqKeyWords.Y();
                while(it.cm())
                {
                    ElementNode curKWValue = (ElementNode)it.OZ();
                    // Child nodes whose u is null are skipped rather than treated as an error.
                    IReportSink curKeyWord = (IReportSink)curKWValue.u;

                    if (curKeyWord != null)
                        curKeyWord.Execute2(ctx);
                }
            }
            catch (LogException ex)
            {
                ctx.M(this, ex);
                throw;
            }
            finally
            {
                ctx.J(this);
            }
        }

        public bool Matches(string curTriggerVal, ExecutionContext ctx)
        {
            Match m;

            switch (matchMode)
            {
                case 0: // equals
                    {
                        // curTriggerVal must not be null here, because Equals is called on it. The
                        // comparison is ordinal and case-sensitive, so "Abc" does not match "abc".
                        if (curTriggerVal.Equals(valueTemplate.Render(ctx)))
                            return true;

                            return false;
                    }

                case 1: // glob
                    {
                        return GlobMatcher.F(curTriggerVal, valueTemplate.Render(ctx));
                    }

                case 2: // regex
                    {
                        // With formatters the pattern depends on ctx, so it is rendered and
                        // compiled again on each call and stored in regex.
                        if (valueTemplate.HasFormatters() || regex == null)
                        {
                            regex = new Regex(valueTemplate.Render(ctx));
                        }

                        // Regex.Match searches anywhere in the input, so the pattern "ab" matches
                        // "xaby". Use ^ and $ for a whole-string test.
                        m = regex.Match(curTriggerVal);

                        return m.Success;
                    }

                default:
                    {
                        // Not reached through the constructor, which only sets the three known
                        // modes.
                        return false;
                    }
            }
        }

        public string GetTagName() => tagName;

        public void GenerateCode(CodeWriter csGen)
        {
            if (csGen is CSharpWriter2)
            {
                EmitCSharp((CSharpWriter2)csGen);
                return;
            }

            csGen.o(GetTagName());
        }

        private void EmitCSharp(CSharpWriter2 csGen)
        {
            throw new LogException(KeywordNamespace.Qualify(GetTagName(), "compile"), "RSBCaseKeyWord only should be compiled via RSBSelectKeyWord.");
        }

        public void EmitMatch(CodeWriter csGen, string expression, string enableVariable)
        {
            if (csGen is CSharpWriter2)
            {
                EmitCSharpMatch((CSharpWriter2)csGen, expression, enableVariable);
                return;
            }

            csGen.o(GetTagName());
        }

        private void EmitCSharpMatch(CSharpWriter2 csGen, string expression, string enableVariable)
        {
            csGen.M(GetTagName()).a();

            csGen.n("if (");
            // The generated test is an if over the case object's matches call with the given
            // expression, and the children's code goes inside that block.
            csGen.r("RSBCaseKeyWord", GetTagName(), matchMode, valueTemplate)
                .q(".matches({0}, {1})) ", expression, csGen.q()).n("{").a().X();

            NodeList reqKeyWords = element.n();
            PIN it = reqKeyWords.Y();
            while(it.cm())
            {
                ElementNode curKWValue = (ElementNode) it.OZ();
                IReportSink curKeyWord = (IReportSink) curKWValue.u;

                if (curKeyWord != null)
                    curKeyWord.GenerateCode(csGen);
            }

            // When enableVariable is given, the generated block assigns it true after the
            // children's code, so it ends up true only on the path where this case matched.
            if (enableVariable != null)
            {
                csGen.q("{0} = true", enableVariable).l();
            }

            csGen.s().n("}").a();
        }
    }
}
