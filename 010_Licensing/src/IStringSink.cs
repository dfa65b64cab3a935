/*
 * Text accumulator: append, append line, insert at an index and reset with text, plus callbacks
 * for raw names and values.
 */
namespace Licensing
{
    internal interface IStringSink
    {
        void AppendText(string text);
        void AppendLine(string text);
        void InsertText(int index, string text);
        void OnRawName(string name);
        void OnRawValue(string value);
        void Reset(string text);
    }
}
