/*
 * Configure takes an options string. Encode takes bytes, host, user, password and a bool array
 * whose elements the callee can set for the caller to read.
 */
namespace Licensing
{
    internal interface IBinaryEncoder
    {
        void Configure(string options);
        void Encode(byte[] data, string host, string user, string password, bool[] accept);
    }
}
