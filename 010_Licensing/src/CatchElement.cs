/*
 * Implements a catch branch that reacts to an exception handed in through SetPendingException.
 * Execute2 does nothing without one. Otherwise TryHandle passes the exception's source and the
 * rendered code to NameCheck.Yq, and on success records description, message, code, details and
 * stack text on an error item. After a match the child keywords run, followed by Cleanup. The
 * caught flag holds that outcome for IsCaught and is reset by each SetPendingException call.
 * EmitCSharp writes C# with the same guarded try/finally shape.
 */
using Licensing;
using System;

namespace Licensing
{
    internal sealed class CatchElement : IReportSink
    {
        internal static readonly KeywordNamespace Keyword = new KeywordNamespace("catch", "rsb:catch", "api:catch");

        private ElementNode element;

        private string tagName = null;

        private FormatTemplate codeTemplate = null;

        /// <summary>
        /// Rendered code pattern. It is computed once and reused when codeTemplate has no
        /// formatters, and recomputed on every TryHandle call otherwise.
        /// </summary>
        private string resolvedCode;

        private bool caught = false;

        private string errorItemName = null;
        /// <summary>
        /// Obtained through cCtx.u on the first match and reused by later matches of this element.
        /// Cleanup requires it to be non-null.
        /// </summary>
        private CallParams errorItem = null;

        private LogException pendingException = null;

        public CatchElement(ElementNode value)
        {
            element = value;
            tagName = Keyword.GetQualifiedName(value);
            caught = false;

            ElementFactory.Create(element.J());

            // The parent must be accepted by at least one of these four rule sets; anything else
            // fails construction.
            bool flag = AllowedChildRules.blb.Matches(element.J().X()) ||
                    SelectChildRules.e.Matches(element.J().X()) ||
                    RenderDirective.Keyword.Matches(element.J().X()) ||
                    ScriptBlock.ScriptTag.Matches(element.J().X());

            if (!flag)
            {
                throw new MappingException(GetTagName(), GetTagName() + " is not allowed as a child of " + element.J().h()
                        + ".", element);
            }

            // default is all
            codeTemplate = new FormatTemplate("*", element);

            PIN it = element.l.Y();
            while(it.cm())
            {
                AttributeNode curPart = (AttributeNode) it.OZ();

                string attrName = curPart.q();
                string attrValue = curPart.u();

                // code is the only accepted attribute. Without it, the "*" template set above
                // stays in place.
                if (attrName.Equals("code"))
                {
                    codeTemplate = new FormatTemplate(attrValue, element);
                }
                else
                {
                    throw new MappingException(GetTagName(), "Unknown attribute " + attrName + ".", element);
                }
            }
        }

        /**
         * Meant to be called only from the case where only execution within
         * this is completed, because, whether an exception is caught or not
         * can be known only after evaluating all the child keywords.
         */
        public bool IsCaught()
        {
            return caught;
        }

        public void Execute2(ExecutionContext ctx)
        {
            ctx.mg(element.bzw);

            ctx.o(this);

            try
            {
                // Without a pending exception, caught keeps its previous value; after
                // SetPendingException(null) that value is false.
                if (pendingException == null)
                    return;

                caught = CatchElement.TryHandle(this, pendingException, ctx);

                if(caught)
                {
                    try
                    {
                        NodeList reqKeyWords = element.n();
                        PIN it = reqKeyWords.Y();
                        while(it.cm())
                        {
                            ElementNode curKWValue = (ElementNode)it.OZ();
                            IReportSink curKeyWord = (IReportSink)curKWValue.u;

                            if (curKeyWord != null)
                                curKeyWord.Execute2(ctx);
                        }
                    }
                    finally
                    {
                        // Cleanup runs only after TryHandle returned true, which guarantees
                        // errorItem exists. It runs even if a child throws.
                        CatchElement.Cleanup(this, ctx);
                    }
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

        /// <summary>
        /// Here ctx is the CatchElement and cCtx the execution context. A null exception returns
        /// false without rendering the code or touching the error item.
        /// </summary>
        public static bool TryHandle(CatchElement ctx, LogException e, ExecutionContext cCtx)
        {
            if (e == null)
                return false;

            if (ctx.codeTemplate.HasFormatters() || ctx.resolvedCode == null)
            {
                ctx.resolvedCode = ctx.codeTemplate.Render(cCtx);
            }

            // Only when NameCheck.Yq returns true for the source and resolvedCode is anything
            // recorded. Otherwise the method returns false.
            if (NameCheck.Yq(e.GetSource(), ctx.resolvedCode))
            {
                string description = e.GetBaseMessage();
                string details = NameCheck.z(e);

                Exception nestedEx = e;

                // Builds the stack text outermost first. With one inner exception, details becomes
                // NameCheck.z(e), a newline, "InnerException: " plus the inner message, a newline,
                // then NameCheck.z(inner).
                while(nestedEx.InnerException != null)
                {
                    nestedEx = nestedEx.InnerException;

                    details += Environment.NewLine;

                    details += "InnerException: " + nestedEx.Message + Environment.NewLine;
                    details += NameCheck.z(nestedEx);
                }

                // Taken before the error item is looked up, and later passed to errorItem.Ov.
                CallParams e2 = cCtx.i();

                // General use case is to have only one RSBErrorKeyWord
                // per RSBCatchKeyWord and, in such a case, the object stored
                // per invocation of RSBCatchKeyWord can be re-used to
                // save time.
                if (ctx.errorItem == null
                    || ctx.errorItemName == null)
                {
                    ctx.errorItemName = cCtx.mm("_error");
                    ctx.errorItem = cCtx.u(ctx.errorItemName);
                }

                // _description and _message both receive the base message, _details the full
                // message and _stacktrace the text built above. Because the item is reused, every
                // match passes fresh values to yx.
                ctx.errorItem.yx("_description", description);
                ctx.errorItem.yx("_message", description);
                ctx.errorItem.yx("_code", e.GetSource());
                ctx.errorItem.yx("_details", e.GetFullMessage());
                ctx.errorItem.yx("_stacktrace", details);

                ctx.errorItem.Ov(e2);

                cCtx.mE(ctx.errorItem);

                return true;
            }

            return false;
        }

        public static void Cleanup(CatchElement ctx, ExecutionContext cCtx)
        {
            cCtx.TF();

            ctx.errorItem.OQ(null);
            ctx.errorItem.OU();
        }

        /// <summary>
        /// Resetting caught keeps an earlier exception's result out of IsCaught until Execute2 runs
        /// for this one.
        /// </summary>
        public void SetPendingException(LogException value)
        {
            caught = false;
            pendingException = value;
        }

        public string GetTagName() => tagName;

        public void GenerateCode(CodeWriter csGen)
        {
            if (csGen is CSharpWriter2)
            {
                this.EmitCSharp((CSharpWriter2)csGen);
                return;
            }

            csGen.o(GetTagName());
        }

        private void EmitCSharp(CSharpWriter2 csGen)
        {
            if (element != null)
            {
                csGen.K(element).a();
            }

            string exVar = csGen.o("RSBCatchKeyWord", GetTagName(), codeTemplate);

            csGen.l();

            // The generated test is skipped once caughtEx is true, and the block sets it true on
            // entry. Among blocks sharing that variable, only the first matching one runs its
            // body.
            csGen.q("if (!" + csGen.V("caughtEx")
                + " && RSBCatchKeyWord.Exec({0}, {1}, {2})) ", exVar,
                csGen.V("exr"), csGen.q()).n("{").a().X();

            csGen.n(csGen.V("caughtEx")).n(" = true").l();

            csGen.n("try {").a().X();

            NodeList reqKeyWords = element.n();

            PIN it = reqKeyWords.Y();
            while(it.cm())
            {
                ElementNode curKWValue = (ElementNode)it.OZ();
                IReportSink curKeyWord = (IReportSink)curKWValue.u;

                if (curKeyWord != null)
                    curKeyWord.GenerateCode(csGen);
            }

            // The generated Cleanup call sits in a finally, so it runs even when a child's
            // generated code throws, as in Execute2.
            csGen.s().n("} finally {").a().X();
            csGen.q("RSBCatchKeyWord.Cleanup({0}, {1})", exVar, csGen.q()).l();
            csGen.s().n("}").a();

            csGen.s().n("}").a();
        }
    }
}
