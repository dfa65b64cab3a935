/*
 * Delegate signature for an action that takes only an ExecutionContext.
 */
namespace Licensing
{
    internal delegate void ItemAction(ExecutionContext context);
}
