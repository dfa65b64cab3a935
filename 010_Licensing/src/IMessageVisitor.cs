/*
 * One callback that receives a WatchedEvent. ISegmentStore registers objects of this type.
 */
namespace Licensing
{
    internal interface IMessageVisitor
    {
        void Process(WatchedEvent watchedEvent);
    }
}
