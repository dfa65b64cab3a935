/*
 * Sends queued log lines to standard output, writing each non-null line under the shared writer
 * lock; opening and closing need no work, and the flush flag is ignored.
 */
using System;

namespace Licensing
{
internal sealed class ConsoleWriter : WriterBase
{
    public ConsoleWriter(string path, NodeList queue) : base(path, queue)
    {
    }
    protected internal override void WriteLine(string text, bool flush)
    {
        lock (WriterBase.SyncLock)
        {
            if (text != null)
            {
                Console.WriteLine(text);
            }
        }
    }
    protected internal override void Close()
    {
    }
    protected internal override void Open()
    {
    }
}
}
