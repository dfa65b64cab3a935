/*
 * Wraps a WriterOptions object held in Navigator, forwarding each accessor to it, and offers
 * ExecuteRules, which reads an error code and message out of a JSON or XML response body.
 * ExecuteRules picks the parser from the content type, tests rules in list order until one
 * matches, gathers codes from codePaths and message text from messagePaths, and then either
 * returns the message or throws an ExecutionError built from it when a rule matched.
 */
using System;

namespace Licensing
{
internal class NavigatorAdapter
{
    /// <summary>
    /// Held as object and cast to WriterOptions on every call, so any other type assigned here
    /// makes each accessor throw InvalidCastException.
    /// </summary>
    protected internal object Navigator;
    protected internal NavigatorAdapter()
    {
    }
    /// <summary>
    /// Each accessor casts Navigator and, apart from HasFeature, passes its arguments through
    /// unchanged; none keeps state of its own.
    /// </summary>
    public virtual int GetCount()
    {
        int value = ((WriterOptions)Navigator).C();
        return value;
    }
    public virtual string GetNameAt(int index)
    {
        string value = ((WriterOptions)Navigator).u(index);
        return value;
    }
    public virtual string GetValueAt(int index)
    {
        string value = ((WriterOptions)Navigator).Y(index);
        return value;
    }
    public virtual string GetTextAt(int index)
    {
        string value = ((WriterOptions)Navigator).n(index);
        return value;
    }
    public virtual string GetPrefixAt(int index)
    {
        string value = ((WriterOptions)Navigator).rL(index);
        return value;
    }
    public virtual int GetSize()
    {
        int value = ((WriterOptions)Navigator).p();
        return value;
    }
    public virtual string GetLocalName(int index)
    {
        string value = ((WriterOptions)Navigator).rr(index);
        return value;
    }
    public virtual string GetNamespaceAt(int index)
    {
        string value = ((WriterOptions)Navigator).rB(index);
        return value;
    }
    public virtual string GetAttributeValue(int index)
    {
        string value = ((WriterOptions)Navigator).rf(index);
        return value;
    }
    public virtual string GetRawAt(int index)
    {
        string value = ((WriterOptions)Navigator).rO(index);
        return value;
    }
    public virtual string GetCurrentName()
    {
        string value = ((WriterOptions)Navigator).n();
        return value;
    }
    public virtual string GetCurrentValue()
    {
        string value = ((WriterOptions)Navigator).i();
        return value;
    }
    public virtual string GetCurrentPath()
    {
        string value = ((WriterOptions)Navigator).g();
        return value;
    }
    public virtual string GetPosition()
    {
        string value = ((WriterOptions)Navigator).o();
        return value;
    }
    /// <summary>
    /// SetContext and GetContext call rT and V, the same pair ExecuteRules uses to move to a path
    /// and then read its value.
    /// </summary>
    public virtual void SetContext(string context)
    {
        ((WriterOptions)Navigator).rT(context);
    }
    /// <summary>
    /// Sends rD a query made of "HasXPath=" and the path, and hands the reply to ExpressionUtil.qn
    /// with false as the second argument.
    /// </summary>
    public virtual bool HasFeature(string path)
    {
        bool value = ExpressionUtil.qn(((WriterOptions)Navigator).rD("HasXPath=" + path), false);
        return value;
    }
    public virtual string GetLocation()
    {
        string value = ((WriterOptions)Navigator).M();
        return value;
    }
    public virtual string GetCurrentNodeName()
    {
        string value = ((WriterOptions)Navigator).W();
        return value;
    }
    public virtual string GetContext()
    {
        string value = ((WriterOptions)Navigator).V();
        return value;
    }
    public virtual string GetItemAt(int index)
    {
        string value = ((WriterOptions)Navigator).T(index);
        return value;
    }
    public virtual int GetIndex()
    {
        int value = ((WriterOptions)Navigator).u();
        return value;
    }
    public virtual string GetNodeAt(int index)
    {
        string value = ((WriterOptions)Navigator).J(index);
        return value;
    }
    public static String PathSeparator = "/";
    /// <summary>
    /// Returns defaultMessage when the content is null, the content type is neither JSON nor XML,
    /// or no path yields text. The content type is lower-cased and checked for "json" before "xml",
    /// so a type containing both is parsed as JSON. Throws instead of returning when a rule
    /// matched.
    /// </summary>
    public static string ExecuteRules(string content, string contentType, string defaultCode, string defaultMessage, ItemList2<string> messagePaths, ItemList2<string> codePaths, ItemList2<ExecutionError> rules)
    {
        // Each non-empty code found replaces this value, so when several code paths yield codes
        // the last one wins.
        string code = defaultCode;
        CharBuffer message = new CharBuffer();
        ExecutionError matchedRule = null;
        // Records message texts already added, so a text found under two message paths appears
        // only once.
        ItemList2<string> seenMessages = new ItemList2<string>();
        try
        {
            if (!ExpressionUtil.qV(content) && contentType != null)
            {
                contentType = contentType.ToLower();
                if (contentType.IndexOf("json") > -1)
                {
                    JsonNode json = new JsonNode();
                    json.Q(content);
                    if (rules != null)
                    {
                        // Rules are tried in order; a rule whose path p() is absent is skipped,
                        // and the first whose value matches K() ends the loop. When
                        // ExpressionUtil.qD(C(), "CONTAINS") is true the test is a substring
                        // check, otherwise exact equality.
                        for (int index = 0; index < rules.V(); index++)
                        {
                            ExecutionError rule = rules.n(index);
                            if (!json.r(rule.p()))
                            {
                                continue;
                            }
                            json.g(rule.p());
                            string value = ExpressionUtil.qu(json.U(), true);
                            bool matched = ExpressionUtil.qD(rule.C(), "CONTAINS") ? value.Contains(rule.K()) : value.Equals(rule.K());
                            if (matched)
                            {
                                matchedRule = rule;
                                break;
                            }
                        }
                    }
                    // Code paths are read before message paths, so the bracketed codes are placed
                    // in the buffer before any message text is added.
                    if (codePaths != null)
                    {
                        foreach (string path in codePaths)
                        {
                            if (!json.r(path))
                            {
                                continue;
                            }
                            json.g(path);
                            // A node whose b() is 5 yields no code and leaves the current code
                            // unchanged.
                            string value = json.b() == 5 ? null : ExpressionUtil.qu(json.U(), true);
                            if (!ExpressionUtil.qV(value))
                            {
                                if (message.b() > 0)
                                {
                                    message.o(0, "[" + value + "] ");
                                }
                                else
                                {
                                    message.cw("[" + value + "] ");
                                }
                                code = value;
                            }
                        }
                    }
                    if (messagePaths != null)
                    {
                        foreach (string path in messagePaths)
                        {
                            if (!json.r(path))
                            {
                                continue;
                            }
                            json.g(path);
                            string value = ExpressionUtil.qu(json.U(), true);
                            if (!ExpressionUtil.qV(value) && !seenMessages.Contains(value))
                            {
                                // Each text ends with a separating space, gaining a period first
                                // when it lacks one: "Not found" becomes "Not found. " and "Done."
                                // becomes "Done. ".
                                message.cw(value + (value.EndsWith(".") ? " " : ". "));
                                seenMessages.Add(value);
                            }
                        }
                    }
                }
                else if (contentType.IndexOf("xml") > -1)
                {
                    WriterOptions document = new WriterOptions();
                    document.rJ(content);
                    // In the XML branch both rules and code paths are read only when codePaths is
                    // non-null, unlike the JSON branch.
                    if (codePaths != null)
                    {
                        if (rules != null)
                        {
                            for (int index = 0; index < rules.V(); index++)
                            {
                                ExecutionError rule = rules.n(index);
                                if (!document.rx(rule.p()))
                                {
                                    continue;
                                }
                                document.rT(rule.p());
                                string value = ExpressionUtil.qu(document.V(), true);
                                bool matched = ExpressionUtil.qD(rule.C(), "CONTAINS") ? value.Contains(rule.K()) : value.Equals(rule.K());
                                if (matched)
                                {
                                    matchedRule = rule;
                                    break;
                                }
                            }
                        }
                        foreach (string path in codePaths)
                        {
                            string nodePath = path;
                            string attribute = null;
                            // A path holding '@' anywhere but at its end is cut there through
                            // StringUtil2.i and StringUtil2.b, the left part serving as node path
                            // for rx and rT and the right part as the attribute name for rH;
                            // otherwise V() gives the node's value.
                            if (path.IndexOf('@') > -1 && path.IndexOf('@') < path.Length - 1)
                            {
                                nodePath = StringUtil2.i(path, 0, path.IndexOf('@'));
                                attribute = StringUtil2.b(path, path.IndexOf('@') + 1);
                            }
                            if (!document.rx(nodePath))
                            {
                                continue;
                            }
                            document.rT(nodePath);
                            string value = attribute != null ? ExpressionUtil.hh(document.rH(attribute)) : ExpressionUtil.hh(document.V());
                            if (!ExpressionUtil.qV(value))
                            {
                                if (message.b() > 0)
                                {
                                    message.o(0, "[" + value + "] ");
                                }
                                else
                                {
                                    message.cw("[" + value + "] ");
                                }
                                code = value;
                            }
                        }
                    }
                    if (messagePaths != null)
                    {
                        foreach (string path in messagePaths)
                        {
                            if (!document.rx(path.IndexOf('@') > -1 && path.IndexOf('@') < path.Length - 1 ? StringUtil2.i(path, 0, path.IndexOf('@')) : path))
                            {
                                continue;
                            }
                            string nodePath = path;
                            string attribute = null;
                            if (path.IndexOf('@') > -1 && path.IndexOf('@') < path.Length - 1)
                            {
                                nodePath = StringUtil2.i(path, 0, path.IndexOf('@'));
                                attribute = StringUtil2.b(path, path.IndexOf('@') + 1);
                            }
                            if (!document.rx(nodePath))
                            {
                                continue;
                            }
                            document.rT(nodePath);
                            string value = attribute != null ? ExpressionUtil.hh(document.rH(attribute)) : ExpressionUtil.hh(document.V());
                            if (!ExpressionUtil.qV(value) && !seenMessages.Contains(value))
                            {
                                message.cw(value + (value.EndsWith(".") ? " " : ". "));
                                seenMessages.Add(value);
                            }
                        }
                    }
                }
            }
        }
        catch (System.Exception)
        {
        }
        string result = defaultMessage;
        if (message.b() > 0)
        {
            result = message.ToString();
        }
        // A matched rule turns the result into an ExecutionError carrying the last code found, or
        // defaultCode if none, and the built message; i is applied with the rule before it is
        // thrown.
        if (matchedRule != null)
        {
            ExecutionError error = new ExecutionError(code, result);
            error.i(matchedRule);
            throw error;
        }
        return result;
    }
}
}
