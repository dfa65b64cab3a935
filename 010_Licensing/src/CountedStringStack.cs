/*
 * Keeps a stack of strings with an integer counter for each entry, held in two parallel arrays
 * indexed by depth. Push doubles both arrays together when they are full and starts the new
 * entry's counter at zero.
 */
using System.Runtime.CompilerServices;
using System.Data.SqlTypes;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.Common;
using System.Xml.Serialization;
namespace Licensing {
	// A growable stack of strings, each entry carrying its own counter.
	internal sealed class CountedStringStack
	{
	    private string[] items = new string[16];
	    private int[] counts = new int[16];
	    private int capacity = 16;
	    private int depth = 0;
	    private int marker = 0;

		public void Push(string value)
		{
		    // Both arrays grow and copy the same depth entries, so index i still matches item to
		    // count; for example, capacity goes from 16 to 32.
		    if (depth == capacity) {
		        capacity *= 2;
		        string[] newItems = new string[capacity];
		        ArrayCopier.Copy(items, 0, newItems, 0, depth);
		        items = newItems;
		        int[] newCounts = new int[capacity];
		        ArrayCopier.Copy(this.counts, 0, newCounts, 0, depth);
		        this.counts = newCounts;
		    }

		    items[depth] = value;
		    // The slot may still hold the count of an entry that was popped earlier, so it is
		    // reset here.
		    this.counts[depth] = 0;
		    depth++;
		}

		public void Pop()
		{
		    depth--;
		}

		public void SetMarker(int value)
		{
		    marker = value;
		}

		public string Peek()
		{
		    // The top entry is at index depth - 1, so the stack must not be empty here.
		    string result = items[depth - 1];

		    return result;
		}

		public void SetTopCount(int value)
		{
		    this.counts[depth - 1] = value;
		}

		public void IncrementTopCount()
		{
		    this.counts[depth - 1]++;
		}

		public int GetDepth()
		{
		    int result = depth;

		    return result;
		}
	}
}
