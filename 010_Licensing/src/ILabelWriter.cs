/*
 * Writes one string label per call.
 */
namespace Licensing
{
    internal interface ILabelWriter
    {
        void WriteLabel(string label);
    }
}
