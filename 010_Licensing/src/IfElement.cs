/*
 * Implements a conditional keyword. The constructor reads attr, value, action, item, operator and
 * exp and requires attr or exp. Execute2 asks the virtual EvaluateCondition, then runs either the
 * child keywords or the else branch attached by AddChild; after the children it may throw a break
 * or continue signal. Evaluate either parses and evaluates a rendered exp, memoised in a static
 * cache shared by every instance, or resolves an object and attribute from item and attr and
 * applies the operator. GenerateCode writes the same structure as C#, with the opening if line
 * supplied by the virtual EmitHeader.
 */
using System;

namespace Licensing
{
    internal class IfElement : IReportSink, IWriteDispatcher
    {
        internal static readonly KeywordNamespace Keyword = new KeywordNamespace("if", "rsb:if", "api:if");

        /// <summary>
        /// Set from attributes. CheckElement fills these fields itself and relies on Evaluate and
        /// EmitHeader reading them.
        /// </summary>
        protected internal FormatTemplate attrExpression = null;
        protected internal string actionName = null;
        protected internal IReportSink elseElement = null;
        protected internal FormatTemplate itemExpression = null;
        protected internal FormatTemplate valueExpression = null;
        protected internal FormatTemplate expressionExpression = null;

        protected internal ElementNode sourceElement;

        // evals to <code>true</code> if <code>expressionExpression</code> evals to a non-boolean and non-empty value.
        // memoize it, once evaluates to either true or false, it never changes.
        private static ResultCache<string, bool> expressionCache = new ResultCache<string, bool>();

        private string tagName = null;

        /// <summary>
        /// Defaults to notnull in both constructors. The other values Evaluate and CompareValues
        /// test for are null, hasvalue, equals, equalsignorecase, notequals, notequalsignorecase,
        /// lessthan and greaterthan.
        /// </summary>
        protected internal string operatorName = null;

        /// <summary>
        /// Leaves every template null and sourceElement unset. CheckElement reaches this
        /// constructor through its implicit base call.
        /// </summary>
        public IfElement()
        {
            tagName = Keyword.ResolveName("");
            operatorName = "notnull";
        }

        public IfElement(ElementNode value)
        {
            sourceElement = value;
            tagName = Keyword.GetQualifiedName(value);
            elseElement = null;
            operatorName = "notnull";

            PIN it = sourceElement.l.Y();
            while(it.cm())
            {
                AttributeNode curPart = (AttributeNode)it.OZ();

                string attrName = curPart.q();
                string attrValue = curPart.u();

                if (StringUtil2.e(attrName, "attr"))
                {
                    this.attrExpression = new FormatTemplate(attrValue, sourceElement);
                }
                else if (StringUtil2.e(attrName, "value"))
                {
                    valueExpression = new FormatTemplate(attrValue, sourceElement);
                }
                else if (StringUtil2.e(attrName, "action"))
                {
                    actionName = attrValue;
                }
                else if (StringUtil2.e(attrName, "item"))
                {
                    itemExpression = new FormatTemplate(attrValue, sourceElement);
                }
                else if (StringUtil2.e(attrName, "operator"))
                {
                    // The raw operator text goes through ExpressionUtil.qt before it is stored.
                    // Later code tests the stored string against fixed names.
                    operatorName = ExpressionUtil.qt(attrValue);
                }
                else if (StringUtil2.e(attrName, "exp"))
                {
                    expressionExpression = new FormatTemplate(attrValue, sourceElement);
                }
                else
                {
                    throw new MappingException(tagName, "Unknown attribute " + attrName + ".", sourceElement);
                }
            }

            // item or value alone is not enough; without attr or exp, construction fails.
            if (this.attrExpression == null && expressionExpression == null)
            {
                throw new MappingException(tagName, "Attribute 'attr' or 'exp' must be specified for " + tagName + ".", sourceElement);
            }
        }

        protected internal virtual bool EvaluateCondition(ExecutionContext cCtx)
        {
            return IfElement.Evaluate(this, cCtx);
        }

        public static bool Evaluate(IfElement ctx, ExecutionContext cCtx)
        {
            bool cGenValue = false;

            if (ctx.expressionExpression != null)
            {
                // evaluate expression and decide the outcome
                string exp = ctx.expressionExpression.Render(cCtx);

                // When ExpressionUtil.qV accepts the rendered text, the result is false and the
                // cache is never consulted.
                if (ExpressionUtil.qV(exp))
                    return false;

                // Memoising by rendered text works because the parsed expression is evaluated with
                // a null context, so its outcome depends only on that text.
                if (expressionCache.b(exp))
                {
                    // this is memoized.
                    cGenValue = expressionCache.X(exp);
                }
                else
                {
                    Expression parsedExp = null;

                    try
                    {
                        parsedExp = Expression.X(exp, 1);
                    }
                    catch (ExpressionException ex)
                    {
                        // Parse and evaluation errors become MappingException carrying the
                        // expression text. They leave before expressionCache.i is called, so the
                        // same text fails again on the next call.
                        throw new MappingException(ctx.GetTagName(), "Cannot parse expression: " + exp
                            + ". Error: " + ExpressionUtil.ln(ex), ctx.sourceElement);
                    }

                    // If parsing yields null, cGenValue stays false and expressionCache.i is
                    // skipped.
                    if (parsedExp != null)
                    {
                        string result = null;
                        try
                        {
                            result = parsedExp.p(null);
                        }
                        catch(ExpressionException ex)
                        {
                            throw new MappingException(ctx.GetTagName(), "Failed to eval expression: " + exp
                                + ". Error: " + ExpressionUtil.ln(ex), ctx.sourceElement);
                        }

                        try
                        {
                            // When ExpressionUtil.qn cannot convert the result, it falls back to
                            // the negation of qV. Non-boolean text therefore counts as true unless
                            // qV accepts it.
                            cGenValue = ExpressionUtil.qn(result, false);
                        }
                        catch (ConversionException)
                        {
                            cGenValue = !ExpressionUtil.qV(result);
                        }

                        expressionCache.i(exp, cGenValue);
                    }
                }
            }
            else
            {
                CallParams ob = null;
                string finalPart = null;

                // item picks the object first; a dotted attr below replaces it.
                if (ctx.itemExpression != null)
                {
                    ob = cCtx.r(ctx.itemExpression.Render(cCtx));
                }

                if (ctx.attrExpression != null)
                {
                    int dotIndex = -1;
                    // Only the first dot splits. For attr "order.line.total", "order" goes to
                    // cCtx.r for the object and "line.total" is left as the attribute name,
                    // replacing any object from item.
                    if ((dotIndex = ctx.attrExpression.Render(cCtx).IndexOf('.')) != -1)
                    {
                        ob = cCtx.r(ctx.attrExpression.Render(cCtx).Substring(0, dotIndex));
                        finalPart = ctx.attrExpression.Render(cCtx).Substring(dotIndex + 1);
                    }
                    else
                    {
                        finalPart = ctx.attrExpression.Render(cCtx);

                        // With an undotted attr and no item, the object comes from cCtx.i().
                        if (ctx.itemExpression == null)
                        {
                            ob = cCtx.i();
                        }
                    }
                }

                // When no object was found, null yields true and hasvalue and notnull yield false.
                // Any other operator throws, naming the item if one was given and otherwise the
                // attribute.
                if (ob == null)
                {
                    // only the notnull or null operators are allowed to have inexistent object or additional part.
                    if (ctx.operatorName.Equals("null"))
                    {
                        cGenValue = true;
                    }
                    else if (ctx.operatorName.Equals("hasvalue"))
                    {
                        cGenValue = false;
                    }
                    else if (!ctx.operatorName.Equals("notnull"))
                    {
                        // throw exception if its other than a null check
                        string reason = "";

                        if (ctx.itemExpression != null)
                        {
                            reason = "Item " + ctx.itemExpression.Render(cCtx);
                        }
                        else if (ctx.attrExpression != null)
                        {
                            reason = "Attribute " + ctx.attrExpression.Render(cCtx);
                        }

                        throw new MappingException(ctx.GetTagName(), reason
                                + " does not exist, only null and notnull operators can be evaluated.", ctx.sourceElement);
                    }
                }
                else if (finalPart != null)
                {
                    // full path is given to an attribute. We compare its value.
                    string val = null;

                    int valCount = 0;

                    // pre-evaluate all needed values
                    valCount = ob.o(finalPart);

                    string evalValue = ctx.valueExpression != null ? ctx.valueExpression.Render(cCtx) : null;

                    // A comparison runs only when the attribute has at least one value and value
                    // renders non-null. For example, attr "total" holding "9" with value "10" and
                    // operator lessthan reaches CompareValues and gives true.
                    if (valCount > 0
                        && evalValue != null)
                    {
                        val = ob.d(finalPart);
                        cGenValue = ctx.CompareValues(val, evalValue);
                    }
                    else
                    {
                        // No comparison is possible here. null is true only for zero values,
                        // notnull only for one or more, and hasvalue when the value read is
                        // non-empty; otherwise cGenValue stays false.
                        if (ctx.operatorName.Equals("null"))
                        {
                            if (valCount == 0)
                            {
                                cGenValue = true;
                            }
                        }
                        else if (ctx.operatorName.Equals("notnull"))
                        {
                            if (valCount > 0)
                            {
                                cGenValue = true;
                            }
                        }
                        else if (ctx.operatorName.Equals("hasvalue"))
                        {
                            val = ob.d(finalPart);

                            if (val != null
                                && !val.Equals(""))
                            {
                                cGenValue = true;
                            }
                        }
                        // throw non-existing attribute only if not comparing against null or notnull
                        else if (valCount > 1)
                        {
                            // Other operators that could not compare end in one of these errors,
                            // and more than one value is checked first.
                            throw new MappingException(ctx.GetTagName(), "The attribute '" + finalPart
                                + "' has more than one value. It cannot be compared with a single value.", ctx.sourceElement);
                        }
                        else if (val == null)
                        {
                            throw new MappingException(ctx.GetTagName(), "The attribute '" + finalPart
                                + "' does not exist.", ctx.sourceElement);
                        }
                        else
                        {
                            throw new MappingException(ctx.GetTagName(), "The value '" + ctx.valueExpression
                                + "' against which the attribute '" + finalPart
                                + "' was being compared evaluates to null.", ctx.sourceElement);
                        }
                    }
                }
                else
                {
                    // only the notnull or null operators are allowed to have no other part.
                    if (ctx.operatorName.Equals("notnull"))
                    {
                        // The object exists but no attribute name was resolved. notnull is true,
                        // null stays false and any other operator throws below.
                        cGenValue = true;
                    }
                    else if (!ctx.operatorName.Equals("null"))
                    {
                        throw new MappingException(ctx.GetTagName(), "Only null and notnull operators can be evaluated on items, attribute must be specifed for other operators.", ctx.sourceElement);
                    }
                }
            }

            return cGenValue;
        }

        #region Utility methods

        /// <summary>
        /// Applies operatorName to the attribute value x and the rendered value y. The four
        /// equality operators return at once. Only lessthan and greaterthan reach the numeric and
        /// string steps below, and any other operator returns false. x must be non-null for the
        /// Equals and CompareTo calls.
        /// </summary>
        private bool CompareValues(string x, string y)
        {
            bool flag = false;

            if (operatorName.Equals("equals"))
            {
                return x.Equals(y);
            }
            else if (operatorName.Equals("equalsignorecase"))
            {
                return StringUtil2.e(x, y);
            }
            else if (operatorName.Equals("notequals"))
            {
                return !(x.Equals(y));
            }
            else if (operatorName.Equals("notequalsignorecase"))
            {
                return !(StringUtil2.e(x, y));
            }

            double dx, dy;

            // double.Parse uses the current culture. If either side fails to parse, the catch
            // falls back to string.CompareTo, which is culture-sensitive too. For example, "9"
            // lessthan "10" is true numerically, while "9a" greaterthan "10" is true as strings
            // because '9' sorts after '1'.
            try
            {
                dx = double.Parse(x);
                dy = double.Parse(y);

                if (operatorName.Equals("lessthan"))
                {
                    if (dx < dy)
                        return true;
                }
                else if (operatorName.Equals("greaterthan"))
                {
                    if (dx > dy)
                        return true;
                }
            }
            catch (Exception)
            {
                // cannot be converted to numbers, do a string comparision.
                if (operatorName.Equals("lessthan"))
                {
                    if(x.CompareTo(y) < 0)
                    {
                        flag = true;
                    }
                }
                else if (operatorName.Equals("greaterthan"))
                {
                    if(x.CompareTo(y) > 0)
                    {
                        flag = true;
                    }
                }
            }

            // flag is only set on the string path, so a numeric comparison that fails its test
            // ends here with false.
            return flag;
        }

        public virtual void Execute2(ExecutionContext cCtx)
        {
            cCtx.mg(sourceElement.bzw);

            cCtx.o(this);

            try
            {
                // condition is false, we do not evaluate the element.
                if (!EvaluateCondition(cCtx))
                {
                    if (elseElement != null)
                    {
                        elseElement.Execute2(cCtx);
                    }

                    return;
                }

                NodeList reqKeyWords = sourceElement.n();
                PIN it = reqKeyWords.Y();
                while(it.cm())
                {
                    ElementNode curKWValue = (ElementNode)it.OZ();
                    IReportSink curKeyWord = (IReportSink)curKWValue.u;

                    if (curKeyWord != null)
                        curKeyWord.Execute2(cCtx);
                }

                // The action is applied only after every child has run, by throwing RsbBreakSignal
                // or RsbContinueSignal. Other action values are ignored.
                if (actionName != null)
                {
                    if (StringUtil2.e(actionName, "break"))
                    {
                        throw new RsbBreakSignal(sourceElement);
                    }
                    else if (StringUtil2.e(actionName, "continue"))
                    {
                        throw new RsbContinueSignal(sourceElement);
                    }
                }
            }
            catch (LogException ex)
            {
                // A LogException is passed to cCtx.M and rethrown unchanged. cCtx.J(this) runs on
                // every exit, including the signals above.
                cCtx.M(this, ex);
                throw;
            }
            finally
            {
                cCtx.J(this);
            }
        }

        #endregion

        #region Request methods

        /// <summary>
        /// Only a node whose u is a SchemaElement is attached, and it becomes the else branch.
        /// Other nodes are ignored, and a later SchemaElement replaces an earlier one.
        /// </summary>
        public void AddChild(ElementNode rKW)
        {
            // only SchemaElement is allowed to fill the requestObject
            if (rKW.u is SchemaElement)
            {
                sourceElement.TB(rKW);
                elseElement = (SchemaElement)rKW.u;
            }
        }

        public virtual string GetTagName() => tagName;

        #endregion

        #region Compile methods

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
            if (sourceElement != null)
            {
                csGen.K(sourceElement).a();
            }

            // EmitHeader must open the block with "{", because this method writes the matching
            // closing brace.
            EmitHeader(csGen);

            NodeList reqKeyWords = sourceElement.n();
            PIN it = reqKeyWords.Y();
            while(it.cm())
            {
                ElementNode curKWValue = (ElementNode)it.OZ();
                IReportSink curKeyWord = (IReportSink)curKWValue.u;

                if (curKeyWord != null)
                    curKeyWord.GenerateCode(csGen);
            }

            // As in Execute2, the generated break or continue throw comes after the children's
            // code, inside the if block.
            if (actionName != null)
            {
                if (StringUtil2.e(actionName, "break"))
                {
                    csGen.n("throw new RSBBreakException(null)").l();
                }
                else if (StringUtil2.e(actionName, "continue"))
                {
                    csGen.n("throw new RSBContinueException(null)").l();
                }
            }

            // The else branch's code goes between "} else {" and the final brace, so it runs only
            // when the generated condition is false.
            if (elseElement != null)
            {
                csGen.s().n("} else {").a().X();
                elseElement.GenerateCode(csGen);
            }

            csGen.s().n("}").a();
        }

        protected internal virtual void EmitHeader(CSharpWriter2 csGen)
        {
            // CheckElement overrides this to add valueTemplate to the arguments. The if line opens
            // the block that EmitCSharp closes.
            csGen.n("if (RSBIfKeyWord.Exec(");
            csGen.r("RSBIfKeyWord", GetTagName(), itemExpression, this.attrExpression, operatorName, valueExpression, expressionExpression,
                            actionName).n(", ");
            csGen.b().n(")) {").a().X();
        }

        #endregion
    }
}
