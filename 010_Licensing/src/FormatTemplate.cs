/*
 * Parses template text in one pass with a character state machine and renders it against an
 * execution context. Literal text is kept as string parts, and each bracketed piece becomes a
 * FormatSegment. A segment's item name, attribute or function name and arguments are
 * FormatTemplates parsed recursively, so they may hold further brackets. Parse can take text in
 * several pieces, but Finish must run before rendering: the constructor runs it unless keepOpen is
 * set, and otherwise Render does. A template with no '[' returns its escaped literal text at
 * render and needs no context.
 */
using System;

namespace Licensing {
internal sealed class FormatTemplate
{
    private bool hasFormatters;
    private NodeList parts;
    private ElementNode element;

    public  FormatTemplate( string text,  ElementNode element) : this(text, element, false)
    {
    }

    /// <summary>
    /// All text fed to Parse, kept raw for error messages and ToString.
    /// </summary>
    private string source = "";
    private FormatSegment segment = null;
    /// <summary>
    /// Formatter name read before '('; the value FUNC marks the argument list of a static function
    /// call.
    /// </summary>
    private string formatterName = "";
    /// <summary>
    /// Arguments collected for the formatter being parsed; a fresh list replaces it whenever a call
    /// takes it, so each FormatterCall keeps its own list.
    /// </summary>
    private  NodeList arguments = new  NodeList();
    private string literalText = "";
    /// <summary>
    /// Counts '[' nested inside a name, so only the matching ']' at depth 0 closes the segment;
    /// parenDepth does the same for '(' inside arguments.
    /// </summary>
    private int bracketDepth = 0;
    /// <summary>
    /// State to return to after an escaped character; it is only ever set to 1, 6 or 9.
    /// </summary>
    private int previousState = 1;
    /// <summary>
    /// States: 1 literal text, 2 after a backslash in literal text, 8 just after '[', 3 after the
    /// item's '.', 7 in the '|' formatter chain, 5 inside an argument list, 9 and 6 inside a
    /// double- or single-quoted argument, 10 after a backslash inside quotes, 4 after a closing
    /// quote.
    /// </summary>
    private int state = 1;
    private  CharBuffer buffer = null;
    private int parenDepth = 0;

    /// <summary>
    /// With keepOpen true more text can be appended through Parse before any render; Finish then
    /// runs at the first render.
    /// </summary>
    public  FormatTemplate( string text,  ElementNode element,  bool keepOpen)
    {
        parts = new  NodeList();
        hasFormatters = false;
        this.element = element;
        literalText = "";
        buffer = new  CharBuffer(text.Length + 32);
        Parse(text);
        bool open = keepOpen;
        if (!open)
        {
            Finish();
        }
    }

    public  void Parse( string text)
    {
        // source grows even for empty text; the early return only skips the loop.
        source += text;
        if (text.Length == 0)
        {
            return;
        }
        // Example: for Hi [_x.name | upper("a")]! the text before '[' becomes a literal part and
        // '[' enters state 8. The '.' makes _x the item, and '|' makes name the attribute. '('
        // takes upper as the formatter name, the quotes capture a, and ')' adds the call upper(a).
        // ']' closes the segment, and Finish stores ! as the last part.
        for (int index = 0; index < text.Length; index++)
        {
            char current = text[index];
            switch (current)
            {
                case '[':
                    if (state == 1)
                    {
                        // Only '[' sets hasFormatters; text gathered before it is stored as a
                        // literal part.
                        hasFormatters = true;
                        if (buffer.b() > 0)
                        {
                            parts.n(buffer.ToString());
                        }
                        segment = new  FormatSegment();
                        buffer.l(0);
                        state = 8;
                        continue;
                    }
                    // An escaped '[' in literal text is kept as a plain bracket instead of opening
                    // a segment.
                    if (state == 2 && previousState == 1)
                    {
                        buffer.cw('[');
                        state = previousState;
                        continue;
                    }
                    // Brackets inside an item or attribute name are copied through and counted, so
                    // [[a].x] yields the item template [a], rendered at runtime.
                    if (state == 3 || state == 8)
                    {
                        buffer.cw('[');
                        bracketDepth++;
                        continue;
                    }
                    if (state == 7)
                    {
                        throw new  MappingException("rsb:format", "Malformed formatter, formatter name must be specified. Evaluating " + source, element);
                    }
                    break;
                case ']':
                    // In the chain, ']' closes the segment; text after the last '|' becomes one
                    // more call, and blank text, as after a closing ')', adds none.
                    if (state == 7)
                    {
                         string name = buffer.ToString().Trim();
                        if (name.Length > 0)
                        {
                            segment.calls.n(new  FormatterCall(name, arguments, text, element));
                        }
                        parts.n(segment);
                        segment = new  FormatSegment();
                        arguments = new  NodeList();
                        buffer.l(0);
                        state = 1;
                        continue;
                    }
                    if (state == 3 || state == 8)
                    {
                        // A plain [name] with no '|' gets one call without a formatter name, so
                        // FormatterCall falls back to its default formatters.
                        if (bracketDepth == 0)
                        {
                            if (buffer.b() == 0)
                            {
                                throw new  MappingException("rsb:format", "Invalid formatter, attribute name must be specified.", element);
                            }
                            segment.nameFormat = new  FormatTemplate(buffer.ToString().Trim(), element, false);
                            segment.calls.n(new  FormatterCall(element, text));
                            parts.n(segment);
                            segment = new  FormatSegment();
                            buffer.l(0);
                            state = 1;
                        }
                        else
                        {
                            bracketDepth--;
                            buffer.cw(']');
                        }
                        continue;
                    }
                    if (state == 2 && previousState == 1)
                    {
                        buffer.cw(']');
                        state = previousState;
                        continue;
                    }
                    break;
                case ')':
                    if (state == 5)
                    {
                        // At depth 0, ')' ends the argument list and a blank trailing unquoted
                        // argument is dropped. So f() has no arguments, while f(,a) keeps an empty
                        // first one.
                        if (parenDepth == 0)
                        {
                             string argument = buffer.ToString().Trim();
                            if (argument.Trim().Length > 0)
                            {
                                arguments.n(new  FormatTemplate(argument, element, false));
                            }
                            segment.calls.n(new  FormatterCall(formatterName, arguments, text, element));
                            formatterName = "";
                            arguments = new  NodeList();
                            buffer.l(0);
                            state = 7;
                        }
                        else
                        {
                            parenDepth--;
                            buffer.cw(')');
                        }
                        continue;
                    }
                    // After a closing quote only whitespace may come before ')' or ','; any other
                    // text gathered in state 4 raises the quoted-parameter error.
                    if (state == 4)
                    {
                        segment.calls.n(new  FormatterCall(formatterName, arguments, text, element));
                        formatterName = "";
                        arguments = new  NodeList();
                        if (buffer.ToString().Trim().Length > 0)
                        {
                            throw new  MappingException("rsb:format", "Parameter to an evaluator if quoted, should not have any other characters following it. Evaluating " + source, element);
                        }
                        buffer.l(0);
                        state = 7;
                        continue;
                    }
                    break;
                case '(':
                    if (state == 7)
                    {
                        formatterName = buffer.ToString().Trim();
                        buffer.l(0);
                        state = 5;
                        continue;
                    }
                    // A '(' right after the name, with no '|', makes a static function segment.
                    // The name becomes the function name, an earlier item part becomes the class
                    // name, and the arguments go to a call named FUNC.
                    if ((state == 3 || state == 8) && bracketDepth == 0)
                    {
                        if (buffer.b() == 0)
                        {
                            throw new  MappingException("rsb:format", "Invalid formatter, class and function name must be specified.", element);
                        }
                        segment.kind = 1;
                        segment.nameFormat = new  FormatTemplate(buffer.ToString().Trim(), element, false);
                        buffer.l(0);
                        formatterName = "FUNC";
                        state = 5;
                        continue;
                    }
                    if (state == 5)
                    {
                        buffer.cw('(');
                        parenDepth++;
                        continue;
                    }
                    break;
                case '.':
                    // Only a '.' met in state 8 at depth 0 splits item from attribute; later dots
                    // arrive in state 3 and stay in the name, so [a.b.c] gives item a and
                    // attribute b.c.
                    if (state == 8 && bracketDepth == 0)
                    {
                        if (buffer.b() == 0)
                        {
                            throw new  MappingException("rsb:format", "Invalid formatter, the item name is empty.", element);
                        }
                        if (segment.itemFormat != null)
                        {
                            throw new  MappingException("rsb:format", "Invalid formatter", element);
                        }
                        segment.itemFormat = new  FormatTemplate(buffer.ToString().Trim(), element, false);
                        buffer.l(0);
                        state = 3;
                        continue;
                    }
                    break;
                case ',':
                    if (state == 5)
                    {
                        // Commas split arguments only at depth 0; unquoted arguments are trimmed,
                        // and nested ones are copied for the argument's own template.
                        if (parenDepth == 0)
                        {
                            arguments.n(new  FormatTemplate(buffer.ToString().Trim(), element, false));
                            buffer.l(0);
                            state = 5;
                        }
                        else
                        {
                            buffer.cw(',');
                        }
                        continue;
                    }
                    if (state == 4)
                    {
                         string rest = buffer.ToString().Trim();
                        if (rest.Length > 0)
                        {
                            throw new  MappingException("rsb:format", "Parameter to an evaluator if quoted, should not have any other characters following it. Evaluating " + source, element);
                        }
                        buffer.l(0);
                        state = 5;
                        continue;
                    }
                    break;
                case '\"':
                    if (state == 5)
                    {
                        if (parenDepth == 0)
                        {
                            // An opening quote at depth 0 starts a quoted argument and discards
                            // any unquoted text already gathered for it; inside nested parentheses
                            // quotes are copied through.
                            buffer.l(0);
                            state = 9;
                        }
                        else
                        {
                            buffer.cw('\"');
                        }
                        continue;
                    }
                    // An escaped quote inside a quoted argument adds the quote itself and returns
                    // to the quoted state.
                    if (state == 10)
                    {
                        buffer.cw('\"');
                        state = previousState;
                        continue;
                    }
                    if (state == 9)
                    {
                        // Quoted text is not trimmed, unlike unquoted arguments.
                        arguments.n(new  FormatTemplate(buffer.ToString(), element, false));
                        buffer.l(0);
                        state = 4;
                        continue;
                    }
                    break;
                case '\'':
                    if (state == 5)
                    {
                        if (parenDepth == 0)
                        {
                            buffer.l(0);
                            state = 6;
                        }
                        else
                        {
                            buffer.cw('\'');
                        }
                        continue;
                    }
                    if (state == 10)
                    {
                        buffer.cw('\'');
                        state = previousState;
                        continue;
                    }
                    if (state == 6)
                    {
                        arguments.n(new  FormatTemplate(buffer.ToString(), element, false));
                        buffer.l(0);
                        state = 4;
                        continue;
                    }
                    break;
                case '\\':
                    // Backslash escapes work only in literal text and quoted arguments; in other
                    // states the backslash is copied as is.
                    if (state == 1)
                    {
                        previousState = state;
                        state = 2;
                        continue;
                    }
                    if (state == 6 || state == 9)
                    {
                        previousState = state;
                        state = 10;
                        continue;
                    }
                    // A doubled backslash in literal text yields one backslash.
                    if (state == 2)
                    {
                        state = previousState;
                        buffer.cw('\\');
                        continue;
                    }
                    break;
                case 'n':
                    if (state == 2)
                    {
                        buffer.cw('\n');
                        state = previousState;
                        continue;
                    }
                    break;
                case 'r':
                    if (state == 2)
                    {
                        buffer.cw('\r');
                        state = previousState;
                        continue;
                    }
                    break;
                case 't':
                    if (state == 2)
                    {
                        buffer.cw('\t');
                        state = previousState;
                        continue;
                    }
                    break;
                case '|':
                    // A '|' after the name ends it and starts the chain; each further '|' turns
                    // the text gathered since into one more call with the arguments collected for
                    // it.
                    if (state == 3 || state == 8)
                    {
                        if (bracketDepth == 0)
                        {
                            if (buffer.b() == 0)
                            {
                                throw new  MappingException("rsb:format", "Invalid formatter, attribute name must be specified.", element);
                            }
                            segment.nameFormat = new  FormatTemplate(buffer.ToString().Trim(), element, false);
                            buffer.l(0);
                            state = 7;
                            continue;
                        }
                    }
                    else if (state == 7)
                    {
                         string name = buffer.ToString().Trim();
                        if (name.Length > 0)
                        {
                            segment.calls.n(new  FormatterCall(name, arguments, text, element));
                        }
                        arguments = new  NodeList();
                        buffer.l(0);
                        state = 7;
                        continue;
                    }
                    break;
            }
            // Any other character after a backslash keeps the backslash, so a backslash followed
            // by x stays as both characters.
            if (state == 2 || state == 10)
            {
                buffer.cw("\\" + current);
                state = previousState;
            }
            else
            {
                buffer.cw(current);
            }
        }
    }

    public  string Render( ExecutionContext context)
    {
        string result = "";
        // A template built with keepOpen is finished at its first render.
        if (buffer != null)
        {
            Finish();
        }
        // Templates with formatters need a context; plain text renders even with a null context.
        if (context == null && hasFormatters)
        {
            throw new  MappingException("rsb:format", "Strings with formatters can only be evaluated at runtime.", element);
        }
        if (!hasFormatters)
        {
            return literalText;
        }
        for (int index = 0; index < parts.g(); index++)
        {
            object part = parts.p(index);
            if (part is string)
            {
                result = string.Concat(result, part);
            }
            else
            {
                string rendered = ((FormatSegment)part).Render(context, element);
                // When parts.g() equals 1 the segment's result is returned as is, null included;
                // in mixed text a null result adds nothing.
                if (parts.g() == 1)
                {
                    result = rendered;
                }
                else
                {
                    if (rendered != null)
                    {
                        result += rendered;
                    }
                }
            }
        }
        return result;
    }

    private  void Finish()
    {
        // Any state other than 1 means an unclosed bracket, argument list or quote, or a trailing
        // backslash.
        if (state != 1)
        {
            throw new  MappingException("rsb:format", "Malformed formatter. Evaluating " + source, element);
        }
        // literalText is what Render returns for a template that had no '['; escapes are already
        // resolved in it.
        if (!hasFormatters)
        {
            literalText = buffer.ToString();
        }
        if (buffer.b() > 0)
        {
            parts.n(buffer.ToString());
        }
        buffer = null;
    }

    public  bool HasFormatters()
    {
        return hasFormatters;
    }

    public override string ToString()
    {
        return source;
    }
}
}
