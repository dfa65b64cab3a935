/*
 * Specialises IfElement into a presence test. It accepts attr, item, action and value attributes,
 * requires exactly one of attr or value, and fixes the operator to hasvalue. With attr, the
 * inherited Evaluate does the work. With value, the rendered text itself decides the outcome.
 */
using System;

namespace Licensing
{
    internal sealed class CheckElement : IfElement
    {
        internal static readonly KeywordNamespace Keyword2 = new KeywordNamespace("check", "rsb:check", "api:check");

        private string tagName = null;

        private FormatTemplate valueTemplate = null;

        /// <summary>
        /// The implicit base call runs the parameterless IfElement constructor. As a result, the
        /// base check for attr or exp does not apply, and exp and operator are rejected here as
        /// unknown attributes.
        /// </summary>
        public CheckElement(ElementNode value)
        {
            sourceElement = value;
            tagName = Keyword2.GetQualifiedName(value);
            elseElement = null;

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
                else if (StringUtil2.e(attrName, "item"))
                {
                    itemExpression = new FormatTemplate(attrValue, sourceElement);
                }
                else if (StringUtil2.e(attrName, "action"))
                {
                    actionName = attrValue;
                }
                else if (StringUtil2.e(attrName, "value"))
                {
                    valueTemplate = new FormatTemplate(attrValue, sourceElement);
                }
                else
                {
                    throw new MappingException(tagName, "Unknown attribute " + attrName + ".", sourceElement);
                }
            }

            // default the operator to hasvalue, since we only
            // make sure the value is present.
            operatorName = "hasvalue";

            // Both missing and both present are errors, so exactly one of attr or value is set
            // after construction.
            if (this.attrExpression == null && valueTemplate == null)
            {
                throw new MappingException(tagName, "Attribute 'attr' or 'value' " +
                        "must be specified for " + tagName + ".", sourceElement);
            }
            else if (valueTemplate != null
                    && this.attrExpression != null)
            {
                throw new MappingException(tagName, "If 'value' is specified 'attr' may not be specfied in " + tagName + ".", sourceElement);
            }
        }

        protected internal override bool EvaluateCondition(ExecutionContext cCtx)
        {
            return CheckElement.EvaluateCheck(this, cCtx);
        }

        public static bool EvaluateCheck(CheckElement ctx, ExecutionContext cCtx)
        {
            if (ctx.valueTemplate == null)
            {
                return IfElement.Evaluate(ctx, cCtx);
            }
            else
            {
                // The result is true unless the value renders to null, to the empty string, or to
                // text for which StringUtil2.e(value, "false") holds. For example, an empty
                // rendering gives false.
                string value = ctx.valueTemplate.Render(cCtx);
                return value != null && !value.Equals("") && !StringUtil2.e(value, "false");
            }
        }

        public override string GetTagName() => tagName;

        protected internal override void EmitHeader(CSharpWriter2 csGen)
        {
            csGen.n("if (RSBCheckKeyWord.Exec(");
            // valueTemplate follows the base arguments. expressionExpression and valueExpression
            // are always null for a check but are still passed.
            csGen.r("RSBCheckKeyWord", GetTagName(), itemExpression, this.attrExpression,
                            operatorName, valueExpression, expressionExpression, actionName, valueTemplate)
                    .n(", ");
            csGen.b().n(")) {").a().X();
        }
    }
}
