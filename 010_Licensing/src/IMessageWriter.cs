/*
 * Five Write overloads, told apart only by their arguments: data with credentials plus either a
 * slice or a secure flag; a host and port with text and flags; a code with text; or text alone.
 */
namespace Licensing
{
    internal interface IMessageWriter
    {
        void Write(byte[] data, string host, string user, string password, int offset, int count);
        void Write(byte[] data, string host, string user, string password, bool secure);
        void Write(string host, int port, string text, int flags);
        void Write(int code, string text);
        void Write(string text);
    }
}
