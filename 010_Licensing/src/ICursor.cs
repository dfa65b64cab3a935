/*
 * MoveNext returns a bool; Reset takes no arguments and returns nothing.
 */
namespace Licensing
{
    internal interface ICursor
    {
        bool MoveNext();
        void Reset();
    }
}
