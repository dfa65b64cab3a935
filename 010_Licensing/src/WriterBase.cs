/*
 * Runs the worker loop shared by the console and file writers: it copies and clears the shared
 * queue under its lock, writes the copy outside it, and waits up to 100 ms on the queue when
 * nothing arrived. The loop ends after 2000 ms with no entries or once a stop request set before a
 * pass has had that pass's batch written, and Close runs on every exit. SyncLock is one static
 * object for all writers, so output to different targets is serialized.
 */
using System.Threading;

namespace Licensing
{
internal abstract class WriterBase
{
    protected internal string Path;
    NodeList queue;
    bool stopRequested;
    protected internal static object SyncLock = new object();
    protected internal abstract void Open();
    protected internal abstract void WriteLine(string text, bool flush);
    protected internal abstract void Close();
    public WriterBase(string path, NodeList queue)
    {
        Path = path;
        this.queue = queue;
        stopRequested = false;
    }
    public void Run()
    {
        stopRequested = false;
        if (ExpressionUtil.qV(Path))
        {
            stopRequested = true;
            return;
        }
        try
        {
            try
            {
                Open();
                bool stopping = false;
                long deadline = CurrentMillis() + 2000;
                while (true)
                {
                    if (stopRequested)
                    {
                        stopping = true;
                    }
                    NodeList batch;
                    lock (queue)
                    {
                        batch = (NodeList) queue.Clone();
                        queue.Clear();
                    }
                    int count = batch.g();
                    // The deadline moves 2000 ms ahead after each non-empty batch, so the thread
                    // ends only after that much idle time; LogWriter.EnsureWriter then starts a
                    // fresh one on the next entry.
                    if (CurrentMillis() > deadline && count == 0)
                    {
                        break;
                    }
                    for (int index = 0; index < count; index++)
                    {
                        // Only the last line of each batch asks for a flush.
                        WriteLine((string) batch.g(index), index == count - 1);
                    }
                    lock (queue)
                    {
                        if (stopRequested && stopping)
                        {
                            return;
                        }
                        if (count == 0)
                        {
                            WaitOn(queue, 100);
                        }
                        else
                        {
                            deadline = CurrentMillis() + 2000;
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }
        finally
        {
            try
            {
                Close();
                stopRequested = true;
            }
            catch (System.Exception)
            {
            }
        }
    }
    public void RequestStop()
    {
        stopRequested = true;
    }
    static void WaitOn(object target, int milliseconds)
    {
        System.Threading.Monitor.Wait(target, milliseconds);
    }
    static long CurrentMillis()
    {
        // Turns 100-nanosecond ticks into milliseconds after subtracting a fixed offset; only
        // differences between two readings are used.
        long millis = (System.DateTime.Now.Ticks - 621355968000000000L) / 10000;
        return millis;
    }
}
}
