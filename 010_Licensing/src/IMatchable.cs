/*
 * AddItem collects objects; Matches tests one object or a ColumnList of objects and returns a
 * bool.
 */
namespace Licensing
{
    internal interface IMatchable
    {
        void AddItem(object item);
        bool Matches(object item);
        bool Matches(ColumnList<object> items);
    }
}
