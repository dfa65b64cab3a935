/*
 * Disposable ICryptoTransform that accepts a key through SetKey and exposes hash bytes through
 * GetHashValue.
 */
using System.Security.Cryptography;

namespace Licensing
{
    internal interface IKeyedTransform : ICryptoTransform, System.IDisposable
    {
        byte[] GetHashValue();
        void SetKey(byte[] key);
    }
}
