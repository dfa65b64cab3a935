/*
 * Response-style writer: headers are set or added, and status, content type and content length are
 * set. Text or byte slices are written. It also has a commit check, a buffering switch, Flush and
 * Redirect.
 */
namespace Licensing
{
    internal interface IStreamWriter
    {
        void SetHeader(string name, string value);
        void AddHeader(string name, string value);
        void Flush();
        void SetStatus(int code, string description);
        bool IsCommitted();
        void SetContentLength(int length);
        int GetStatus();
        void SetContentType(string contentType);
        void Write(string text);
        void Redirect(string url);
        void Write(byte[] buffer, int offset, int count);
        void SetBuffered(bool buffered);
        string GetContentType();
    }
}
