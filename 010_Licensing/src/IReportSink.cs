/*
 * Executes against an ExecutionContext, generates output through a CodeWriter, and returns a tag
 * name.
 */
namespace Licensing
{
    internal interface IReportSink
    {
        void Execute2(ExecutionContext context);
        void GenerateCode(CodeWriter writer);
        string GetTagName();
    }
}
