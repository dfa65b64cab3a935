/*
 * Named string lookup by key, with an overload that takes a default, plus a listing of keys.
 */
namespace Licensing
{
    internal interface IStringProvider
    {
        string GetString(string key);
        string GetString(string key, string defaultValue);
        string[] GetKeys();
        string GetName();
    }
}
