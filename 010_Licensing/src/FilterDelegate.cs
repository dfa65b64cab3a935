/*
 * Delegate signature for a predicate that takes a LogException and an ExecutionContext and returns
 * a bool.
 */
namespace Licensing
{
    internal delegate bool FilterDelegate(LogException error, ExecutionContext context);
}
