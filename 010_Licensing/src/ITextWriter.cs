/*
 * The same markup members as ITextSink, with WriteText and WriteComment in place of its first two.
 * Element start and finish carry prefix, local name, namespace URI and an isEmpty flag, and the
 * attribute writers take a name and a value.
 */
namespace Licensing
{
    internal interface ITextWriter
    {
        void WriteText(string text);
        void WriteComment(string text);
        void FinishElement(string prefix, string localName, string namespaceUri, bool isEmpty);
        void WriteProcessingInstruction(string text);
        void WriteCharEntity(int code, string text);
        void WriteDocType(string name, string[] identifiers);
        void WriteEntityRef(string name);
        void WriteEvdeFen(string text);
        void WriteWhitespace(string text);
        void WriteString(string name, string value);
        void BeginElement(string prefix, string localName, string namespaceUri, bool isEmpty);
        void WriteRawAttribute(string name, string value);
    }
}
