/*
 * One getter that returns a long count, so values past int's 2,147,483,647 limit still fit.
 */
namespace Licensing
{
    internal interface ICounter
    {
        long GetCount();
    }
}
