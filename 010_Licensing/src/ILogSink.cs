/*
 * Fourteen void callbacks for status, progress, errors, request headers, log lines, reconnects,
 * cookies, body data, header text, completion and transfer data. OnReconnect and OnBodyReceived
 * take bool arrays whose elements the handler can set for the caller to read. Unlike IDataSink, it
 * extends no other interface.
 */
namespace Licensing
{
    internal interface ILogSink
    {
        void OnStatusReceived(int code, string text);
        void OnProgress(string field, int value, string text);
        void OnError(int code, string description);
        void OnErrorDetail(int code, string detail);
        void OnRequestHeader(string field, string value);
        void OnLog(int level, string message, string logType);
        void OnReconnect(string location, bool[] accept);
        void OnCookieSet(string name, string value, string expires, string domain, string path, bool secure);
        void OnBodyReceived(byte[] data, string host, string user, string password, bool[] accept);
        void OnHeaderRead(string text);
        void OnCompleted(int code);
        void OnStatusReceivedCode(int code);
        void OnStatusLine(string version, int code, string text);
        /// <summary>
        /// Transfer data arrives as an array with offset and length, plus an integer direction.
        /// </summary>
        void OnDataReceived(int direction, byte[] data, int offset, int length);
    }
}
