/*
 * Extends IStatusSink with twelve void callbacks that carry status codes and lines, progress,
 * errors and error details, request headers, log lines, cookies, completion and data chunks.
 * OnReconnect receives a bool array whose elements the handler can set for the caller to read
 * back. OnChunkReceived takes a long byte count next to an int percent.
 */
namespace Licensing
{
    internal interface IDataSink : IStatusSink
    {
        void OnStatusReceived(int code, string text);
        void OnProgress(string field, int value, string text);
        void OnError(int code, string description);
        void OnCompleted(int code);
        void OnErrorDetail(int code, string detail);
        void OnRequestHeader(string field, string value);
        void OnLog(int level, string message, string logType);
        void OnReconnect(string location, bool[] accept);
        void OnCookieSet(string name, string value, string expires, string domain, string path, bool secure);
        void OnStatusLine(string version, int code, string text);
        void OnStatusCode(int code);
        void OnChunkReceived(int direction, long bytes, int percent, byte[] text);
    }
}
