/*
 * Tests a FileInfoProvider against a string pattern and returns a bool.
 */
namespace Licensing
{
    internal interface IFilterMatcher
    {
        bool Matches(FileInfoProvider file, string pattern);
    }
}
