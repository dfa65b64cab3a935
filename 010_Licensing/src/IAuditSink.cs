/*
 * Extends IResponseSink with three ExecutionContext callbacks, and HandleError also receives a
 * LogException.
 */
namespace Licensing
{
    internal interface IAuditSink : IResponseSink
    {
        void WriteContent(ExecutionContext context);
        void HandleError(ExecutionContext context, LogException error);
        void WriteResponse(ExecutionContext context);
    }
}
