/*
 * Boolean comparison of two ITransportLayer values.
 */
namespace Licensing
{
    internal interface IKeyComparer
    {
        bool Compare(ITransportLayer left, ITransportLayer right);
    }
}
