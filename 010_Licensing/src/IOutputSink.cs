/*
 * Fourteen void callbacks matching ILogSink except for two: a separately named log callback in
 * place of OnLog, and OnChunkReceived in place of OnDataReceived. OnReconnect and OnBodyReceived
 * take bool arrays whose elements the handler can set for the caller to read.
 */
namespace Licensing
{
    internal interface IOutputSink
    {
        void OnStatusReceived(int code, string text);
        void OnProgress(string field, int value, string text);
        void OnError(int code, string description);
        void OnCompleted(int code);
        void OnErrorDetail(int code, string detail);
        void OnRequestHeader(string field, string value);
        void OnKerberosLog(int level, string message, string logType);
        void OnReconnect(string location, bool[] accept);
        void OnCookieSet(string name, string value, string expires, string domain, string path, bool secure);
        void OnBodyReceived(byte[] data, string host, string user, string password, bool[] accept);
        void OnHeaderRead(string text);
        void OnStatusReceivedCode(int code);
        void OnStatusLine(string version, int code, string text);
        /// <summary>
        /// Chunks report a long byte count, an int percent and a byte array.
        /// </summary>
        void OnChunkReceived(int direction, long bytes, int percent, byte[] text);
    }
}
