/*
 * Renders one bracketed piece of a template by running its chain of formatter calls in order. The
 * first call produces the starting value, either from an item's attribute (kind 0) or from a
 * static function (kind 1). Each later call reformats the previous call's output through ValueOf.
 * FormatTemplate's parser fills the fields.
 */
using System;

namespace Licensing {
internal sealed class FormatSegment
{
    /// <summary>
    /// 0 selects item and attribute lookup in Render; 1 selects a static function call, set by the
    /// parser when '(' follows the name directly.
    /// </summary>
    internal int kind = 0;
    internal NodeList calls = new  NodeList();
    /// <summary>
    /// nameFormat holds the attribute name for kind 0 or the function name for kind 1; itemFormat
    /// holds the text before the '.', used as the item name or the class name.
    /// </summary>
    internal FormatTemplate nameFormat;
    internal FormatTemplate itemFormat;

    public  string Render( ExecutionContext context,  ElementNode element)
    {
        string result = "";
        for (int index = 0; index < calls.g(); index++)
        {
            FormatterCall call = (FormatterCall)calls.p(index);
            if (index == 0)
            {
                 // nameFormat is itself a template, so the name can be built at runtime from
                 // nested brackets.
                 string name = nameFormat == null ? null : nameFormat.Render(context);
                if (kind == 0)
                {
                    CallParams item = null;
                     int mode = 2;
                     bool isInternal = false;
                    // With no item part the item comes from context.i(), and a name starting with
                    // '@' switches to mode 4 with the item from context.u("_feeds").
                    if (itemFormat == null)
                    {
                        isInternal = true;
                        item = context.i();
                        if (name != null && name.Length > 0 && name[0] == '@')
                        {
                            mode = 4;
                            item = context.u("_feeds");
                        }
                    }
                    else
                    {
                         string itemName = itemFormat.Render(context);
                        // Item names that begin with an underscore are flagged internal, as are
                        // items taken from the context when no item part is given.
                        if (itemName.StartsWith("_"))
                        {
                            isInternal = true;
                        }
                        item = context.r(itemFormat.Render(context));
                        if (item == null)
                        {
                            throw new  MappingException("rsb:format", "Item " + itemFormat.Render(context) + " specified in the formatter, does not exist.", element);
                        }
                    }
                    if (mode == 4)
                    {
                        result = call.Evaluate(context, item, isInternal, StringUtil2.b(name, 1), mode);
                    }
                    else
                    {
                        result = call.Evaluate(context, item, isInternal, name, mode);
                    }
                }
                else
                {
                    if (kind == 1)
                    {
                         string className = null;
                        if (itemFormat != null)
                        {
                            className = itemFormat.Render(context);
                        }
                        result = call.CallStatic(context, className, name);
                    }
                }
            }
            else
            {
                result = call.ValueOf(context, result);
            }
        }
        return result;
    }
}
}
