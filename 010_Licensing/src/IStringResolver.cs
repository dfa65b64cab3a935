/*
 * One lookup from a key to a string, given a default value.
 */
namespace Licensing
{
    internal interface IStringResolver
    {
        string Resolve(string key, string defaultValue);
    }
}
