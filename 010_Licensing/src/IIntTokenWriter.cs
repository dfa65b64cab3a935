/*
 * Writes one named integer value per call.
 */
namespace Licensing
{
    internal interface IIntTokenWriter
    {
        void Write(string name, int value);
    }
}
