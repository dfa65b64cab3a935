/*
 * Runs one formatter or static function call for a FormatSegment. Argument templates are rendered
 * anew on every evaluation. Depending on the path, the call then fetches an item's attribute for a
 * joiner or template engine looked up by formatter name, formats a list of feed entries, reformats
 * an earlier result, or invokes a named static function. Calls built without a formatter name fall
 * back to the static default formatters. Evaluate, ValueOf and CallStatic each wrap failures in a
 * MappingException that repeats the call, its rendered arguments and the source text.
 */
using System;

namespace Licensing {
internal sealed class FormatterCall
{
    private NodeList parameters;
    private string[] argValues;
    private string formatterName;
    private ElementNode element;
    private string sourceText = "";

    /// <summary>
    /// Used for a bare [name]: formatterName and parameters stay null, so Evaluate picks the
    /// default engine, joiner or feed formatter, and argValues stays null.
    /// </summary>
    public FormatterCall( ElementNode element, string sourceText)
    {
        this.element = element;
        this.sourceText = sourceText;
    }

    public  FormatterCall( string name,  NodeList parameters,  string sourceText,  ElementNode element)
    {
        bool valid = name != null && name.Length > 0;
        if (!valid)
        {
            throw new MappingException("rsb:format", "Malformed formatter, null formatter.", element);
        }
        this.element = element;
        formatterName = name;
        this.parameters = parameters;
        this.sourceText = sourceText;
    }

    /// <summary>
    /// Shared by all instances and used only when formatterName is null.
    /// </summary>
    private static  IStringJoiner defaultJoiner = new  EmptyAttributeFormatter();
    private static  ITextFormatter  defaultFeedFormatter = new  EmptyFeedFormatter();
    private static  ITemplateEngine  defaultEngine = new  EmptyValueFormatter();

    /// <summary>
    /// Arguments may hold formatters, so they are rendered against the current context at each
    /// evaluation; with no parameters, argValues is left untouched.
    /// </summary>
    private  void EvaluateParameters( ExecutionContext context)
    {
        if (parameters == null)
        {
            return;
        }
        argValues = new string[parameters.g()];
        for (int index = 0; index < parameters.g(); index++)
        {
            argValues[index] = ((FormatTemplate)parameters.p(index)).Render(context);
        }
    }

    public  string Evaluate( ExecutionContext context,  CallParams item,  bool isInternal,  string name,  int mode)
    {
        try
        {
            string result = "";
            EvaluateParameters(context);
            // Mode 2 resolves the name through NameCheck.ME; a null result is reported as an
            // invalid attribute name.
            if (mode == 2)
            {
                ItemReference reference = NameCheck.ME(name);
                if (reference != null)
                {
                    if (reference.H)
                    {
                         ITemplateEngine engine = formatterName == null ? defaultEngine : context.W(formatterName);
                        CallParams values = null;
                        // The item itself goes to the engine only for an internal item whose U is
                        // "*" and whose D is null or "*"; in every other case the values come from
                        // item.yO.
                        if (!isInternal || (reference.D != null && !reference.D.Equals("*") || !reference.U.Equals("*")))
                        {
                            values = item.yO(name, isInternal);
                        }
                        else
                        {
                            values = item;
                        }
                        result = engine.tx(new  ValueArgs(values), argValues);
                    }
                    else
                    {
                         IStringJoiner joiner = formatterName == null ? defaultJoiner : context.n(formatterName);
                         // With D set the attribute name is D:U, so D "a" and U "b" give "a:b".
                         string attributeName = reference.D == null ? reference.U : reference.D + ":" + reference.U;
                         NodeList attributeValues = item.yQ(attributeName, isInternal);
                        string[] values = null;
                        // When q is false the entries read through p up to g() are passed, or a
                        // single null if yQ returned null.
                        if (!reference.q)
                        {
                            if (attributeValues == null)
                            {
                                values = new string[1] { null };
                            }
                            else
                            {
                                values = new string[attributeValues.g()];
                                for (int index = 0; index < attributeValues.g(); index++)
                                {
                                    values[index] = (string)attributeValues.p(index);
                                }
                            }
                        }
                        else if (attributeValues != null && attributeValues.g() >= reference.h)
                        {
                            values = new string[1];
                            // When q is true and h is -1, the joiner gets the string form of
                            // attributeValues.g(), and a non-null G is rejected.
                            if (reference.h == -1)
                            {
                                if (reference.G != null)
                                {
                                    throw new MappingException("rsb:format", "Invalid array suffix " + reference.G, element);
                                }
                                values[0] = string.Concat(attributeValues.g());
                            }
                            else
                            {
                                // Otherwise h is one-based, so an h of 2 reads p(1).
                                values[0] = (string)attributeValues.p(reference.h - 1);
                            }
                        }
                        else
                        {
                            // A null list, or one whose g() is below h, passes a single null
                            // value.
                            values = new string[1] { null };
                        }
                        result = joiner.Join(values, argValues);
                    }
                    return result;
                }
                else
                {
                    throw new MappingException("rsb:format", "Attempt to reference the value of an attribute using an invalid name " + name, element);
                }
            }
            else if (mode == 3)
            {
                 ITemplateEngine engine = formatterName == null ? defaultEngine : context.W(formatterName);
                result = engine.tx(new  ValueArgs(item), argValues);
            }
            else if (mode == 4)
            {
                 // Mode 4 formats the first entry with the arguments and every later entry through
                 // Ew without them, then appends Ek's result; a null or empty list is an error.
                 ITextFormatter formatter = formatterName == null ? defaultFeedFormatter : context.g(formatterName);
                 NodeList entries = (NodeList)context.R.q(item.d(name));
                if (entries != null && entries.g() != 0)
                {
                    result = formatter.Format(new  ValueArgs((CallParams)entries.p(0)), argValues);
                    for (int index = 1; index < entries.g(); index++)
                    {
                        result += formatter.Ew(new  ValueArgs((CallParams)entries.p(index)));
                    }
                    result += formatter.Ek();
                }
                else
                {
                    throw new MappingException("rsb:format", "No feed url found in :" + name, element);
                }
            }
            return result;
        }
        catch ( System.Exception error)
        {
            // This also catches the MappingExceptions thrown above and wraps them again. The
            // message mirrors the call: name title, formatter upper and one argument rendering a
            // give [ title | upper("a") ]. An argument that fails to render shows its source
            // between FAILED markers.
            bool closed = false;
            string description = "[ " + name;
            // closed records whether ' ]' was already added, so it appears once, after any
            // parameters.
            if (formatterName == null)
            {
                description += " ]";
                closed = true;
            }
            else
            {
                description = description + " | " + formatterName;
            }
            string parameterText = "";
            if (parameters != null)
            {
                parameterText += "(";
                for (int index = 0; index < parameters.g(); index++)
                {
                    if (index == 0)
                    {
                        parameterText += "\"";
                    }
                    else
                    {
                        parameterText += ", \"";
                    }
                    try
                    {
                        parameterText += ((FormatTemplate)parameters.p(index)).Render(context);
                    }
                    catch ( System.Exception)
                    {
                        parameterText = parameterText + " FAILED -> " + ((FormatTemplate)parameters.p(index)).ToString() + " <- FAILED ";
                    }
                    parameterText += "\"";
                }
                parameterText += ")";
            }
            description += parameterText;
            if (!closed)
            {
                description += " ]";
            }
            throw new  MappingException("rsb:format", "Formatter " + description + " failed in the evaluation of " + sourceText.Trim() + ". The error was:\n" + ExceptionText.e(error), element);
        }
    }

    /// <summary>
    /// Used for every call after the first in a chain: value is the previous call's result, passed
    /// as a one-element array to the joiner that context.n returns for formatterName.
    /// </summary>
    public  string ValueOf( ExecutionContext context,  string value)
    {
        try
        {
            EvaluateParameters(context);
            return context.n(formatterName).Join(new string[1] { value }, argValues);
        }
        catch ( System.Exception error)
        {
            throw CreateValueOfException(context, value, error);
        }
    }

    private  MappingException CreateValueOfException( ExecutionContext context,  string value,  System.Exception error)
    {
        // This assigns the field itself, so the placeholder name stays on this instance after the
        // first failure.
        if (formatterName == null)
        {
            formatterName = "[] - ValueOf";
        }
        string parameterText = "";
        if (parameters != null)
        {
            for (int index = 0; index < parameters.g(); index++)
            {
                try
                {
                    parameterText += "\n";
                    parameterText += ((FormatTemplate)parameters.p(index)).Render(context);
                }
                catch ( System.Exception)
                {
                    parameterText = parameterText + "Unable to evaluate: " + ((FormatTemplate)parameters.p(index)).ToString();
                }
            }
        }
        return new MappingException("rsb:format", "Formatter " + formatterName + " failed in the evaluation of " + sourceText.Trim() + ". The error was:\n" + ExceptionText.e(error) + "\nValue: " + value + "\nParameters: " + parameterText, element);
    }

    public  string CallStatic( ExecutionContext context,  string className,  string functionName)
    {
        try
        {
            EvaluateParameters(context);
            // A null className, meaning the template had no item part, selects a fixed default
            // class name.
            if (className != null)
            {
                className = className + "." + className;
            }
            else
            {
                className = "MelmeTro.RsbOps.RSBFunctions";
            }
            object value = context.h(className, functionName, argValues);
            // A null return stays null, which FormatTemplate.Render passes through only when
            // parts.g() equals 1.
            return value == null ? null : value.ToString();
        }
        catch ( System.Exception error)
        {
            // The catch sees className after its reassignment, so the message shows the class name
            // actually used unless EvaluateParameters failed first.
            throw CreateCallException(context, className, functionName, error);
        }
    }

    private  MappingException CreateCallException( ExecutionContext context,  string className,  string functionName,  System.Exception error)
    {
        // Unlike Evaluate's message, the description always closes with ' ]' after the parameters
        // and names the class and function instead of a formatter.
        string description = "[ " + className + "." + functionName;
        string parameterText = "";
        if (parameters != null)
        {
            parameterText += "(";
            for (int index = 0; index < parameters.g(); index++)
            {
                if (index == 0)
                {
                    parameterText += "\"";
                }
                else
                {
                    parameterText += ", \"";
                }
                try
                {
                    parameterText += ((FormatTemplate)parameters.p(index)).Render(context);
                }
                catch ( System.Exception)
                {
                    parameterText = parameterText + " FAILED -> " + ((FormatTemplate)parameters.p(index)).ToString() + " <- FAILED ";
                }
                parameterText += "\"";
            }
            parameterText += ")";
        }
        description += parameterText;
        description += " ]";
        return new MappingException("rsb:format", "Static function " + description + " failed in the evaluation of " + sourceText.Trim() + ". The error was:\n" + ExceptionText.e(error), element);
    }
}
}
