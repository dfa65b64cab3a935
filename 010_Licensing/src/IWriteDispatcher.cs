/*
 * Adds one ElementNode child per call.
 */
namespace Licensing
{
    internal interface IWriteDispatcher
    {
        void AddChild(ElementNode element);
    }
}
