/*
 * Generic map-style contract with Put, Get, Clear and separate key and value collections. IRowMap
 * builds on it.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface IKeyedCollection<TKey, TValue>
    {
        void Clear();
        void Put(TKey key, TValue value);
        TValue Get(TKey key);
        ICollection<TValue> GetValues();
        ICollection<TKey> GetKeys();
    }
}
