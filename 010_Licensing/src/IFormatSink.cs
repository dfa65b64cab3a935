/*
 * Eight void callbacks for connection, connection status, incoming data, disconnect, error, ready
 * and SSL status. OnServerAuthentication passes the certificate bytes, subject, issuer and status,
 * plus a bool array whose elements the handler can set for the caller to read.
 */
namespace Licensing
{
    internal interface IFormatSink
    {
        void OnConnected(int code, string description);
        void OnConnectionStatus(string eventName, int code, string description);
        void OnDataIn(byte[] data, bool endOfLine);
        void OnDisconnected(int code, string description);
        void OnError(int code, string description);
        void OnReady();
        void OnServerAuthentication(byte[] certificate, string subject, string issuer, string status, bool[] accept);
        void OnSslStatus(string message);
    }
}
