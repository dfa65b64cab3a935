/*
 * Shares one log writer per target among callers through a static registry keyed by the
 * upper-cased path, counting references so the last Release stops it. Acquire registers or reuses
 * an entry, and WriteEntry formats a line, hands it to an optional listener and, unless the target
 * is a sink event, queues it. The queue is the same NodeList given to the WriterBase subclass,
 * whose Run drains it on a background thread; Enqueue adds under the queue lock and pulses
 * waiters.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Licensing
{
internal class LogWriter
{
    long droppedCount = 0;
    NodeList queue;
    string key;
    string path;
    int level;
    int refCount;
    long maxSize;
    WriterBase writer;
    Thread workerThread;
    IIntTokenWriter listener;
    string prefix;
    int targetType;
    /// <summary>
    /// Maps upper-cased target paths to shared LogWriter instances; every access in this class is
    /// made under a lock on this map.
    /// </summary>
    static OrderedMap registry = new OrderedMap();
    LogWriter(string key, string path, int targetType)
    {
        queue = new NodeList();
        this.key = key;
        this.path = path;
        level = 0;
        maxSize = 0;
        refCount = 0;
        writer = null;
        workerThread = null;
        this.targetType = targetType;
    }
    public void SetListener(IIntTokenWriter listener)
    {
        this.listener = listener;
    }
    public string GetKey()
    {
        string value = this.key;
        return value;
    }
    public void SetPrefix(string prefix)
    {
        this.prefix = prefix;
    }
    /// <summary>
    /// Returns the shared writer for a target, creating and registering it on first use with
    /// refCount 1; later calls add one to refCount and raise the level if the new one is higher,
    /// but keep the first maxSize. For a plain file target (type 1) the path is first replaced by
    /// FileInfoProvider.V(). Returns null when the path is null or empty, and targets differing
    /// only in case share one writer.
    /// </summary>
    public static LogWriter Acquire(string target, int level, string maxSize)
    {
        lock (registry)
        {
            LogWriter found = null;
            string path = target;
            int targetType = GetTargetType(path);
            if (path != null && targetType == 1)
            {
                path = new FileInfoProvider(target).V();
            }
            if (path != null && path.Length > 0)
            {
                string key = path.ToUpper();
                if (registry.ContainsKey(key))
                {
                    found = (LogWriter) registry.q(key);
                    found.refCount++;
                    if (level > found.level)
                    {
                        found.level = level;
                    }
                }
                else
                {
                    found = new LogWriter(key, path, targetType);
                    found.level = level;
                    found.maxSize = ExpressionUtil.r(maxSize);
                    found.refCount = 1;
                    registry.q(key, found);
                }
            }
            return found;
        }
    }
    /// <summary>
    /// Looks up a writer like Acquire but changes neither refCount nor level; with no entry it
    /// returns a new writer that is not put into the registry.
    /// </summary>
    public static LogWriter Find(string target)
    {
        lock (registry)
        {
            LogWriter found = null;
            string path = target;
            int targetType = GetTargetType(path);
            if (path != null && targetType == 1)
            {
                path = new FileInfoProvider(target).V();
            }
            if (path != null && path.Length > 0)
            {
                string key = path.ToUpper();
                if (registry.ContainsKey(key))
                {
                    found = (LogWriter) registry.q(key);
                }
                else
                {
                    found = new LogWriter(key, path, targetType);
                }
            }
            return found;
        }
    }
    /// <summary>
    /// Takes the registry key, which is the upper-cased path, not the raw target. Each call lowers
    /// refCount by one; at zero the writer is told to stop, the caller blocks until the worker
    /// thread has ended, and only then is the entry removed.
    /// </summary>
    public static void Release(string key)
    {
        lock (registry)
        {
            if (ExpressionUtil.qV(key) || !registry.ContainsKey(key))
            {
                return;
            }
            LogWriter found = (LogWriter) registry.q(key);
            found.refCount--;
            if (found != null && found.refCount == 0)
            {
                found.StopWriter();
                found.WaitForWorker();
                if (registry.ContainsKey(key))
                {
                    registry.Remove(key);
                }
            }
        }
    }
    /// <summary>
    /// Spins without sleeping until the worker thread is no longer alive; returns at once if no
    /// worker was ever started.
    /// </summary>
    public void WaitForWorker()
    {
        if (workerThread != null)
        {
            while (workerThread.IsAlive)
            {
            }
        }
    }
    public void Log(int level, string text)
    {
        this.WriteEntry(level, text, null, true);
    }
    public void LogFormatted(int level, string text, string[] args)
    {
        this.WriteEntry(level, text, args, true);
    }
    /// <summary>
    /// Builds one log line and delivers it. Entries above this writer's level are skipped unless a
    /// listener is set or the level is -1, and format arguments are applied only when args is
    /// non-empty.
    /// </summary>
    public void WriteEntry(int level, string text, string[] args, bool addHeader)
    {
        if (ExpressionUtil.qV(path) || text == null)
        {
            return;
        }
        if (listener == null && level != -1 && level > this.level)
        {
            return;
        }
        string message = text;
        if (args != null && args.Length > 0)
        {
            message = ExpressionUtil.hY(text, args);
        }
        CharBuffer line = new CharBuffer();
        if (!ExpressionUtil.qV(prefix))
        {
            line.cw(prefix);
        }
        // The prefix comes first, then any leading carriage returns, newlines and tabs of the
        // message, then the timestamp, a tab, the level, a tab and the rest; for example "\nDone"
        // at level 2 becomes a newline, the time, "\t2\tDone". With a listener set no header is
        // added.
        if (addHeader && listener == null)
        {
            string timestamp = System.DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzzz");
            int position = 0;
            while (position < message.Length)
            {
                char current = message[position];
                if (current != '\r' && current != '\n' && current != '\t')
                {
                    break;
                }
                line.cw(current);
                position++;
            }
            line.cw(timestamp).cw("\t").cw(level).cw("\t").cw(StringUtil2.b(message, position));
        }
        else
        {
            line.cw(message);
        }
        // The listener gets the line and level even for sink event targets (type 3), which are
        // never queued.
        if (listener != null)
        {
            listener.G(line.ToString(), level);
        }
        if (targetType != 3)
        {
            // Once queue.g() reaches 25000, new entries are only counted; the next entry that fits
            // first logs a notice with that count at its own level, then is queued itself.
            if (queue.g() >= 25000)
            {
                droppedCount++;
            }
            else
            {
                if (droppedCount > 0)
                {
                    string notice = "Dropped " + droppedCount + " messages due to exceeding the maximum log messages size.";
                    // Reset before calling Log, because Log re-enters this method and would
                    // otherwise emit the notice again.
                    droppedCount = 0;
                    Log(level, notice);
                }
                Enqueue(line.ToString());
            }
        }
    }
    private void StopWriter()
    {
        if (writer != null)
        {
            lock (queue)
            {
                writer.RequestStop();
            }
        }
    }
    /// <summary>
    /// Adds under the queue lock, starts the writer if needed, and pulses the lock so a worker
    /// waiting in WaitOn wakes at once.
    /// </summary>
    private void Enqueue(string text)
    {
        lock (queue)
        {
            queue.Add(text);
            EnsureWriter();
            Signal(queue);
        }
    }
    /// <summary>
    /// Creates the writer on first use, a ConsoleWriter for STDOUT targets (type 2) and a
    /// RollingFileWriter otherwise, and starts a new worker thread whenever none is alive, since
    /// Run ends on its own after an idle spell.
    /// </summary>
    private void EnsureWriter()
    {
        if (writer == null)
        {
            if (targetType == 2)
            {
                writer = new ConsoleWriter(path, queue);
            }
            else
            {
                writer = new RollingFileWriter(path, maxSize, queue);
            }
        }
        if (workerThread == null || !workerThread.IsAlive)
        {
            workerThread = new System.Threading.Thread(new System.Threading.ThreadStart(writer.Run));
            workerThread.Start();
        }
    }
    private static int GetTargetType(string target)
    {
        int type;
        bool notSink = !ExpressionUtil.a(target, "SINKEVENT://", true);
        if (!notSink)
        {
            type = 3;
        }
        else
        {
            bool notConsole = !ExpressionUtil.a(target, "STDOUT://", true);
            if (!notConsole)
            {
                type = 2;
            }
            else
            {
                type = 1;
            }
        }
        return type;
    }
    static void Signal(object target)
    {
        System.Threading.Monitor.PulseAll(target);
    }
}
}
