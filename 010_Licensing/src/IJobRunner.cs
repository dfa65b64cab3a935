/*
 * Sets a suffix string, runs against an ExecutionContext with an async flag, and returns a
 * ServiceInfo for a context.
 */
namespace Licensing
{
    internal interface IJobRunner
    {
        void SetSuffix(string suffix);
        void Run(ExecutionContext context, bool async);
        ServiceInfo GetResult(ExecutionContext context);
    }
}
