/*
 * IKeyedCollection from ISortableNodeList keys to ISubList rows, with Add, Find, an emptiness
 * check and bulk key addition.
 */
namespace Licensing
{
    internal interface IRowMap : IKeyedCollection<ISortableNodeList, ISubList>
    {
        void Add(ISortableNodeList key, ISubList rows);
        ISubList Find(ISortableNodeList key);
        bool IsEmpty();
        void AddKeys(ColumnList<ISortableNodeList> keys);
    }
}
