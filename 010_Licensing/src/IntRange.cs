/*
 * Two int bounds. Nothing in the struct checks that Minimum is at most Maximum, and a default
 * instance has both at 0.
 */
namespace Licensing
{
    internal struct IntRange
    {
        internal int Minimum;

        internal int Maximum;
    }
}
