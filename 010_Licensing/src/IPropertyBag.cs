/*
 * Multi-valued string bag: each name can hold several values, reached by name or by integer
 * position, with an optional value index. Add, insert, remove and copy are declared next to a
 * read-only flag. The backing Hashtable and ArrayList can also be read or replaced directly.
 */
using System.Collections;

namespace Licensing
{
    internal interface IPropertyBag
    {
        string GetString(string name);
        void SetString(string name, string value);
        /// <summary>
        /// GetValue comes in four forms: by name, by name and index, by position, and by position
        /// and index.
        /// </summary>
        string GetValue(string name);
        string GetValue(string name, int index);
        int GetCount(string name);
        string[] GetKeys();
        string[] GetValues(string name);
        void AddValue(string name, string value);
        void InsertValue(string name, string value, int index);
        /// <summary>
        /// AddValue and InsertValue also have forms that take an integer position instead of a
        /// name.
        /// </summary>
        void AddValue(int position, string value);
        void InsertValue(int position, string value, int index);
        void Remove(string name);
        void CopyFrom(IPropertyBag other);
        void SetReadOnly(bool readOnly);
        bool IsReadOnly();
        Hashtable GetTable();
        void SetTable(Hashtable table);
        ArrayList GetList();
        void SetList(ArrayList list);
        int IndexOf(string name);
        void SetAttribute(string name, string value);
        void SetValues(string name, ArrayList values);
        string GetValue(int position);
        string GetValue(int position, int index);
        int GetCount(int position);
    }
}
