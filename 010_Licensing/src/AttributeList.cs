/*
 * A non-generic ArrayList with thin wrappers that rename base operations, plus a resize helper, a
 * last-item peek that throws on empty, a remove-by-value that reports success, and a bracketed
 * text form. Clone builds a new list from this one, so the items themselves are shared.
 */
using System;

using System.Data.Common;
using System.Collections;
using System.Collections.Generic;


namespace Licensing
{
  internal sealed class AttributeList : ArrayList
  {
    public AttributeList() { }
      
    public AttributeList(System.Collections.ICollection items) : base(items) { }
    public AttributeList(int capacity) : base(capacity) { }
      
    internal int CountItems()
    {
      int count;
      count = this.Count;
      return count;
    }
      
    internal void SetLength(int length)
    {
      // Shrinking drops everything from index length onward; growing pads with null until Count
      // equals length, e.g. Count 2 and length 5 adds three nulls. A negative length makes
      // RemoveRange throw.
      if (!(length >= this.Count)) this.RemoveRange(length, this.Count - length);
      else
        while (length > this.Count)
          this.Add(null);
    }
      
    /// <summary>
    /// Takes the item before the index, the reverse of the base Insert and of InsertItem.
    /// </summary>
    internal void InsertAt(object item, int index)
    {
      this.Insert(index, item);
    }
      
    internal void AppendItem(object item)
    {
      this.Add(item);
    }
      
    internal void AppendRange(System.Collections.ICollection items)
    {
      this.AddRange(items);
    }
      
    internal void InsertItem(int index, object item)
    {
      this.InsertAt(item, index);
    }
      
    internal void SetItem(object item, int index)
    {
      this[index] = item;
    }
      
    internal object PeekLast()
    {
      object last;
      // An empty list throws a bare Exception rather than returning null.
      if (this.Count == 0) throw (new System.Exception());
      last = this[this.Count - 1];
      return last;
    }
      
    internal bool IsEmpty()
    {
      bool empty;
      empty = this.Count == 0;
      return empty;
    }
      
    internal object ItemAt(int index)
    {
      object item;
      item = this[index];
      return item;
    }
      
    internal object GetItem(int index)
    {
      object item;
      item = this[index];
      return item;
    }
      
    internal bool RemoveItem(object item)
    {
      int index;
      System.Boolean found, result;
      index = IndexOf(item);
      found = index != -1;
      // Only the first equal item is removed, even when duplicates exist.
      if (found) this.RemoveAt(this.IndexOf(item));
      result = found;
      return result;
    }
      
    internal void RemoveAtIndex(int index)
    {
      RemoveAt(index);
    }
      
    public override string ToString()
    {
      string text;
      System.Text.StringBuilder builder = new System.Text.StringBuilder();
      int index;
      builder.Append('[');
      for (index = 0; index < Count; index++)
      {
        if (index > 0) builder.Append(", ");
        // Each item must be non-null here; e.g. items 1 and 2 give "[1, 2]".
        builder.Append(this[index].ToString());
      }

      builder.Append(']');
      text = builder.ToString();
      return text;
    }
      
    public override object Clone()
    {
      object copy;
      copy = new AttributeList(this);
      return copy;
    }
  }
}
