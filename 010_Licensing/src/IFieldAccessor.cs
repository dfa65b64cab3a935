/*
 * Socket-style connection contract. It has get/set pairs for an owner object, remote and local
 * endpoints, socket options, buffer sizes, byte counters and state flags. It then adds connect,
 * disconnect, send, pause and resume operations, and Raise methods that report connection events.
 * Every option is a separate method pair, so an implementation has to supply each one even if it
 * only stores the value.
 */
namespace Licensing
{
    internal interface IFieldAccessor
    {
        object GetOwner();
        void SetOwner(object owner);
        string GetHost();
        void SetHost(string host);
        int GetPort();
        void SetPort(int port);
        string GetLocalHost();
        void SetLocalHost(string host);
        int GetLocalPort();
        void SetLocalPort(int port);
        bool IsConnected();
        bool IsReadable();
        void SetConnected(bool connected);
        bool GetKeepAlive();
        void SetKeepAlive(bool value);
        /// <summary>
        /// The sent-byte counter is a long, while the pending-byte count and buffer sizes are ints.
        /// </summary>
        long GetBytesSent();
        void SetBytesSent(long value);
        bool GetLinger();
        void SetLinger(bool value);
        bool GetNoDelay();
        void SetNoDelay(bool value);
        bool GetReuseAddress();
        void SetReuseAddress(bool value);
        int GetTimeout();
        void SetTimeout(int value);
        bool GetBlocking();
        void SetBlocking(bool value);
        int GetTtl();
        void SetTtl(int value);
        bool GetAcceptData();
        void SetAcceptData(bool value);
        bool GetUseIPv6();
        void SetUseIPv6(bool value);
        int GetInBufferSize();
        void SetInBufferSize(int value);
        bool GetSingleLine();
        void SetSingleLine(bool value);
        bool GetFirewallAuto();
        void SetFirewallAuto(bool value);
        bool GetSslEnabled();
        void SetSslEnabled(bool value);
        int GetOutBufferSize();
        void SetOutBufferSize(int value);
        int GetMaxLineLength();
        void SetMaxLineLength(int value);
        int GetLingerTime();
        void SetLingerTime(int value);
        int GetRetryCount();
        void SetRetryCount(int value);
        /// <summary>
        /// The end-of-line marker is a byte array, not a string.
        /// </summary>
        byte[] GetEol();
        void SetEol(byte[] value);
        int GetBytesPending();
        void SetBytesPending(int value);
        bool GetReadyToSend();
        void SetReadyToSend(bool value);
        bool GetCompressed();
        void SetCompressed(bool value);
        bool GetTruncated();
        void SetTruncated(bool value);
        bool GetPaused();
        void SetPaused(bool value);
        bool GetClosing();
        void SetClosing(bool value);
        /// <summary>
        /// Disconnect is offered with and without a force flag.
        /// </summary>
        void Disconnect();
        void Disconnect(bool force);
        void Connect(bool secure, bool async);
        /// <summary>
        /// Send takes the whole array, a slice given by offset and count, or a slice plus integer
        /// flags.
        /// </summary>
        void Send(byte[] data);
        void Send(byte[] data, int offset, int count);
        void Send(byte[] data, int offset, int count, int flags);
        int GetAvailable();
        void SetRemainingData(byte[] data);
        void Pause();
        /// <summary>
        /// A whole ConnectionSettings object can be set or read, next to the individual option
        /// pairs above.
        /// </summary>
        void SetSettings(ConnectionSettings settings);
        ConnectionSettings GetSettings();
        void Resume();
        /// <summary>
        /// RaiseError, RaiseDisconnected and RaiseConnected take an ExceptionText. RaiseDataIn
        /// takes data and an end-of-line flag, and RaiseReadyToSend takes nothing.
        /// </summary>
        void RaiseError(ExceptionText error);
        void RaiseDisconnected(ExceptionText error);
        void RaiseDataIn(byte[] data, bool endOfLine);
        void RaiseConnected(ExceptionText error);
        void RaiseReadyToSend();
        /// <summary>
        /// Log takes an integer level and raw bytes rather than a string.
        /// </summary>
        void Log(int level, byte[] data);
    }
}
