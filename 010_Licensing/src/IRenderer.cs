/*
 * Begin, end and error hooks, each given an ExecutionContext and an IReportSink, and the error
 * hook also a LogException.
 */
namespace Licensing
{
    internal interface IRenderer
    {
        void BeginRender(ExecutionContext context, IReportSink sink);
        void EndRender(ExecutionContext context, IReportSink sink);
        void RenderError(ExecutionContext context, IReportSink sink, LogException error);
    }
}
