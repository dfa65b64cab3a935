/*
 * One parameterless Reset. ICursor and IValueCursor declare their own Reset without inheriting
 * this.
 */
namespace Licensing
{
    internal interface IResettable
    {
        void Reset();
    }
}
