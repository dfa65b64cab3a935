/*
 * Exception for logging failures that keeps a source name and a full message alongside the base
 * message; the first two constructors build the full message as the source, " -- " and the
 * message, with a null source treated as empty.
 */
using System;

namespace Licensing
{
internal class LogException : Exception
{
    string source;
    string fullMessage;
    public LogException(string source, string message) : base(message)
    {
        this.source = source;
        fullMessage = (source == null ? "" : source) + " -- " + message;
    }
    public LogException(string source, string message, Exception inner) : base(message, inner)
    {
        this.source = source;
        fullMessage = (source == null ? "" : source) + " -- " + message;
    }
    /// <summary>
    /// Takes the full message exactly as given, without adding the source to it.
    /// </summary>
    public LogException(string source, string message, string fullMessage) : base(message)
    {
        this.source = source;
        this.fullMessage = fullMessage;
    }
    public string GetBaseMessage()
    {
        return Message;
    }
    public string GetFullMessage()
    {
        return fullMessage;
    }
    public void SetFullMessage(string value)
    {
        fullMessage = value;
    }
    public string GetSource()
    {
        return source;
    }
}
}
