/*
 * Provides shared helpers: a byte-array ordering, lock-guarded queues and a dictionary, a
 * connection flag that callers wait on, and a logger wrapper that tolerates a missing target. The
 * queues and the dictionary take one private lock for each operation, so a single call does not
 * interleave with another. ConnectionGate receives state changes through OnStateChanged, and
 * WaitForConnection polls for the connected state until a deadline. ForwardingLogger passes each
 * call to the inner logger when there is one.
 */
using System;
using System.Threading;
using System.Collections.Generic;

namespace Licensing {

  static class ByteArrayExtensions {
   
    /// <summary>
    /// Orders byte arrays lexicographically by unsigned byte value, with a shorter array first when
    /// it is a prefix of the longer one; for example {1,2} against {1,3} gives -1, and {1,2}
    /// against {1,2,0} gives -1 from the length comparison.
    /// </summary>
    public static int CompareBytes(this byte[] v, byte[] w) {
      if (v == null && w == null) {
        return 0;
      }
      if (v == null || w == null) {
        return 0;
      }
      int n = Math.Min(v.Length, w.Length);
      for (int i = 0; i < n; i++) {
        if (v[i] > w[i]) {
          return 1;
        } else if (v[i] < w[i]) {
          return -1;
        }
      }
      return v.Length.CompareTo(w.Length);
    }
  }

  sealed class LockedQueue<T> {
    private Object m_lock = new Object();
    private Queue<T> m_items = new Queue<T>();
    /// <summary>
    /// Set by Complete; nothing here clears it.
    /// </summary>
    private bool m_ready = false;

    public LockedQueue() {}

    public bool IsComplete { 
      get {
        return m_ready;
      }
    }

    public int Count { 
      get {
        return m_items.Count;
      }
    }

    public void Complete() {
      lock (m_lock) {
        m_ready = true;
      }
    }

    public void Enqueue(T item) {
      lock (m_lock) {
        m_items.Enqueue(item);
      }
    }

    /// <summary>
    /// Returns false immediately when the queue is empty.
    /// </summary>
    public bool TryDequeue(out T result, int timeoutSeconds) {
      lock (m_lock) {
        if (m_items.Count <= 0) {
          result = default(T);
          return false;
        } else {
          result = m_items.Dequeue();
          return true;
        }
      }
    }
  }

  /// <summary>
  /// One lock guards lookups and changes. Keys, Values, Count and enumeration reach the
  /// inner dictionary directly, outside the lock.
  /// </summary>
  class SynchronizedDictionary<
      TKey, 
      TValue> 
      : IDictionary<TKey,TValue>, ICollection<KeyValuePair<TKey, TValue>>, 
      IEnumerable<KeyValuePair<TKey, TValue>>, System.Collections.IEnumerable
  {
    private object m_lock = new object();
    private Dictionary<TKey, TValue> m_dictionary = new Dictionary<TKey, TValue>();

    public ICollection<TValue> Values
    {
        get { return m_dictionary.Values; }
    }

    public ICollection<TKey> Keys
    {
        get { return m_dictionary.Keys; }
    }

    public int Count
    {
        get { return m_dictionary.Count; }
    }

    public bool IsReadOnly
    {
        get { return false; }
    }

    public TValue this[TKey key]
    {
        get
        {
            TValue value;

            if (!TryGetValue(key, out value))
            {
                throw new KeyNotFoundException();
            }

            return value;
        }
        set { 
          if (key == null) {
            throw new ArgumentException("key");
          }
          lock (m_lock) {
            m_dictionary[key] = value;
          }
        }
    }

    /// <summary>
    /// Removes and returns the value in one locked step; a missing key yields default(TValue) with
    /// no error.
    /// </summary>
    public TValue TakeValue(TKey key) {
      lock (m_lock) {
        TValue value = default(TValue);
        if (m_dictionary.ContainsKey(key)) {
          value = m_dictionary[key];
          m_dictionary.Remove(key);
        }
        return value;
      }
    }

    /// <summary>
    /// A null key throws before the lock is taken, and value is default(TValue) whenever false is
    /// returned.
    /// </summary>
    public bool TryGetValue(TKey key, out TValue value) {
      if (key == null) {
        throw new ArgumentNullException("key");
      }

      lock (m_lock) {
        value = default(TValue);
        if (m_dictionary.ContainsKey(key)) {
          value = m_dictionary[key];
          return true;
        }
        return false;
      }
    }

    public void Clear() {
      lock (m_lock) {
        m_dictionary.Clear();
      }
    }

    public bool ContainsKey(TKey key) {
      if (key == null) {
          throw new ArgumentException("key");
      }

      lock (m_lock) {
        return m_dictionary.ContainsKey(key);
      }
    }

    /// <summary>
    /// Unlike the indexer setter, this rejects null values and throws on an existing key instead of
    /// overwriting it.
    /// </summary>
    public void Add(TKey key, TValue value) {
        if (key == null) {
            throw new ArgumentException("key");
        }
        if (value == null) {
            throw new ArgumentException("value");
        }

        lock (m_lock) {
          if (m_dictionary.ContainsKey(key)) {
              throw new ArgumentException("Key Already Exist.");
          }
          m_dictionary.Add(key, value);
        }
    }

    public bool Remove(TKey key) {
      if (key == null) {
        throw new ArgumentException("key");
      }

      lock (m_lock) {
        if (!m_dictionary.ContainsKey(key)) {
          return false;
        }

        m_dictionary.Remove(key);
        return true;
      }
    }

    public void Add(KeyValuePair<TKey, TValue> item)
    {
        Add(item.Key, item.Value);
    }

    /// <summary>
    /// Matches only when the key exists and object.Equals holds for the stored and the given
    /// values.
    /// </summary>
    public bool Contains(KeyValuePair<TKey, TValue> item)
    {
        TValue value;
        return TryGetValue(item.Key, out value) && Equals(value, item.Value);
    }

    public void CopyTo(KeyValuePair<TKey, TValue>[] array,
        int arrayIndex)
    {
        lock (m_lock) {
          ((ICollection<KeyValuePair<TKey, TValue>>)m_dictionary).CopyTo(array, arrayIndex);
        }
    }

    /// <summary>
    /// Goes through the ICollection interface, so the pair is removed only when both key and value
    /// match.
    /// </summary>
    public bool Remove(KeyValuePair<TKey, TValue> item)
    {
        lock (m_lock) {
          return ((ICollection<KeyValuePair<TKey, TValue>>)m_dictionary).Remove(item);
        }
    }

    public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
    {
      return m_dictionary.GetEnumerator();
    }

    System.Collections.IEnumerator 
        System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator();
    }
  }

  /// <summary>
  /// Follows the same pattern as LockedQueue without the completion flag; TryDequeue returns false
  /// at once when the queue is empty.
  /// </summary>
  sealed class SynchronizedQueue<T> {

    public SynchronizedQueue() {
    }

    public int Count { 
      get {
        return m_queue.Count;
      }
    }

    public bool TryDequeue(out T request) {
      lock (m_lock) {
        request = default(T);
        if (m_queue.Count > 0) {
          request = m_queue.Dequeue();
          return true;
        }

        return false;
      }
    }

    public void Enqueue(T item) {
      lock (m_lock) {
        m_queue.Enqueue(item);
      }
    }

    private Object m_lock = new Object();
    private Queue<T> m_queue = new Queue<T>();
  }

  sealed class ConnectionGate : IMessageVisitor
  {
    private volatile bool m_connected;
    private readonly System.Threading.ManualResetEvent m_manualResetEvent
       = new System.Threading.ManualResetEvent(false);
    /// <summary>
    /// Static, so every ConnectionGate instance shares this one lock.
    /// </summary>
    private static readonly object m_lock = new Object();

    public ConnectionGate() {
      Reset();
    }

    /// <summary>
    /// Clears the connected flag, so WaitForConnection times out unless a later connected state
    /// arrives.
    /// </summary>
    public void Reset() {
      lock (m_lock) {
        m_manualResetEvent.Set();
        m_connected = false;
      }
    }

    /// <summary>
    /// Only a state whose h() equals jGP.f marks the gate connected; any other state clears the
    /// flag.
    /// </summary>
    public void OnStateChanged(jGt state) {
      if (state.h() == jGP.f) {
        lock (m_lock) {
          m_connected = true;
          System.Threading.Monitor.PulseAll(m_lock);
          m_manualResetEvent.Set();
        }
      } else {
        lock (m_lock) {
          m_connected = false;
          System.Threading.Monitor.PulseAll(m_lock);
        }
      }
    }

    /// <summary>
    /// Polls the flag under the lock without sleeping until the deadline passes and returns as soon
    /// as the flag is set; with a zero or negative timeout the loop is skipped, and the final check
    /// throws TimeoutException unless the gate is already connected.
    /// </summary>
    internal void WaitForConnection(TimeSpan timeout) {
      DateTime endTime = DateTime.UtcNow + timeout;
      TimeSpan remto = timeout;
      while (remto.TotalMilliseconds > 0) {

        lock (m_lock) {
          if (m_connected) {
            return;
          }
        }

        remto = endTime - DateTime.UtcNow;
      }
      lock (m_lock) {
        if (!m_connected) {
          throw new TimeoutException("Did not connect");
        }
      }
    }
  }

  sealed class ForwardingLogger : EvdeFen.Sql.ILogger {
    private EvdeFen.Sql.ILogger m_logger;

    public ForwardingLogger(EvdeFen.Sql.ILogger logger) {
      m_logger = logger;
    }

    /// <summary>
    /// With no inner logger, every Log call is silently dropped.
    /// </summary>
    public void Log(int i, string call, string message) {
      if (m_logger != null) {
        m_logger.Log(i, call, message);
      }
    }

    public void Log(int i, string call, byte[] message) {
      if (m_logger != null) {
        m_logger.Log(i, call, message);
      }
    }

    public void Log(int i, string call, byte[] message, int off, int length) {
      if (m_logger != null) {
        m_logger.Log(i, call, message, off, length);
      }
    }

    public void Log(int i, string call, string message, string[] args) {
      if (m_logger != null) {
        m_logger.Log(i, call, message, args);
      }
    }

    /// <summary>
    /// Only the exception's Message is forwarded, through the string Log overload.
    /// </summary>
    public void LogException(int i, string call, Exception e) {
      if (m_logger != null) {
        m_logger.Log(i, call, e.Message);
      }
    }
  }
}
