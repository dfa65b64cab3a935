/*
 * Exposes a root ScriptBlock and executes against an ExecutionContext.
 */
namespace Licensing
{
    internal interface IRequestHandler
    {
        ScriptBlock GetRootElement();
        void Execute(ExecutionContext context);
    }
}
