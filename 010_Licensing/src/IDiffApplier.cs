/*
 * UpdateMatched works on one CharBuffer; ApplyRules takes a source and a target CharBuffer.
 */
namespace Licensing
{
    internal interface IDiffApplier
    {
        void UpdateMatched(CharBuffer buffer);
        void ApplyRules(CharBuffer source, CharBuffer target);
    }
}
