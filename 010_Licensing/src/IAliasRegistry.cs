/*
 * Contract with one method that takes a single string and returns nothing.
 */
namespace Licensing
{
    internal interface IAliasRegistry
    {
        void PushPageToken(string token);
    }
}
