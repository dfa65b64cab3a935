/*
 * Builds one string from a names array and a values array.
 */
namespace Licensing
{
    internal interface IStringJoiner
    {
        string Join(string[] names, string[] values);
        string ToString();
    }
}
