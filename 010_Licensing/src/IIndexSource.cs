/*
 * A TransportMode exposed as a get/set method pair rather than as a C# property.
 */
namespace Licensing
{
    internal interface IIndexSource
    {
        [System.Runtime.CompilerServices.SpecialName]
        TransportMode GetMode();

        [System.Runtime.CompilerServices.SpecialName]
        void SetMode(TransportMode mode);
    }
}
