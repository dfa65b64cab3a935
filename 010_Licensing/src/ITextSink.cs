/*
 * Markup output for elements, attributes, text, whitespace, entities, doctype and processing
 * instructions. Member for member it matches ITextWriter, except that WriteLine and WriteHeader
 * stand where ITextWriter has WriteText and WriteComment. The two interfaces are unrelated types,
 * so an object of one cannot be passed where the other is expected.
 */
using System.Runtime.CompilerServices;

namespace Licensing
{
    internal interface ITextSink
    {
        void WriteLine(string text);
        void WriteHeader(string text);
        void FinishElement(string prefix, string localName, string namespaceUri, bool isEmpty);
        void WriteProcessingInstruction(string text);
        void WriteCharEntity(int code, string text);
        void WriteDocType(string name, string[] identifiers);
        void WriteEntityRef(string name);
        void WriteEvdeFen(string text);
        void WriteWhitespace(string text);
        void WriteString(string name, string value);
        /// <summary>
        /// BeginElement and FinishElement both take a prefix, a local name, a namespace URI and an
        /// isEmpty flag.
        /// </summary>
        void BeginElement(string prefix, string localName, string namespaceUri, bool isEmpty);
        void WriteRawAttribute(string name, string value);
    }
}
