/*
 * String-to-string store with Get, Set and a listing of keys.
 */
namespace Licensing
{
    internal interface IKeyStore
    {
        string[] GetKeys();
        string Get(string key);
        void Set(string key, string value);
    }
}
