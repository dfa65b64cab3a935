/*
 * Unsigned count beside a pointer to an array of sbyte pointers; reading it requires unsafe code.
 */
namespace Licensing
{
    internal struct PolicyParameters
    {
        public uint Count;
        public unsafe sbyte** Values;
    }
}
