/*
 * Appends log lines to a UTF-8 file and starts it over once the on-disk size plus the bytes
 * written since the last flush reaches maxSize. Open, WriteLine and Close all take the shared
 * WriterBase lock, and WriteLine writes nothing until Open has created the stream.
 */
using System.IO;
using System.Text;

namespace Licensing
{
internal sealed class RollingFileWriter : WriterBase
{
    long maxSize;
    long fileSize;
    long pendingBytes;
    TextWriter writer = null;
    public RollingFileWriter(string path, long maxSize, NodeList queue) : base(path, queue)
    {
        this.maxSize = maxSize;
        fileSize = 0;
        pendingBytes = 0;
    }
    protected internal override void Open()
    {
        lock (WriterBase.SyncLock)
        {
            if (writer == null)
            {
                writer = new StreamWriter(Path, true, Encoding.UTF8);
                fileSize = new FileInfoProvider(Path).K();
                pendingBytes = 0;
            }
        }
    }
    protected internal override void WriteLine(string text, bool flush)
    {
        lock (WriterBase.SyncLock)
        {
            if (writer == null || text == null)
            {
                return;
            }
            RollIfNeeded();
            writer.WriteLine(text);
            // pendingBytes adds the length of ExpressionUtil.lk's result for each line; a flush
            // happens on the batch's last line or above 512000 pending, and then fileSize is
            // re-read from disk.
            pendingBytes += ExpressionUtil.lk(text).Length;
            if (flush || pendingBytes > 512000)
            {
                writer.Flush();
                pendingBytes = 0;
                fileSize = new FileInfoProvider(Path).K();
            }
        }
    }
    protected internal override void Close()
    {
        lock (WriterBase.SyncLock)
        {
            if (writer != null)
            {
                writer.Close();
            }
            fileSize = new FileInfoProvider(Path).K();
            pendingBytes = 0;
            writer = null;
        }
    }
    protected internal void RollIfNeeded()
    {
        // A maxSize of 0 or less turns rolling off. Runs inside WriteLine's lock; Close and Open
        // take the same lock again, which a C# lock allows for the thread already holding it.
        if (maxSize > 0 && pendingBytes + fileSize >= maxSize)
        {
            Close();
            ExpressionUtil.g(Path);
            Open();
        }
    }
}
}
