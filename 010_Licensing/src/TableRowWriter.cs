using System;
using System.Collections.Generic;

namespace Licensing {
  /// <summary>
  /// Collects column values per path while a document is parsed, and builds completed rows into
  /// rowPool whenever the path stack empties.
  /// </summary>
  internal class TableRowWriter {

    private OrderedMap valueTable;

    private PathNode2 currentNode;


    protected internal static Int32 OutputPlain = 0, OutputNested = 1;
    protected internal static Int32 NodeNone = 0, PathModeFull = 1;

    ///
    /// <summary>
    /// This variable keeps the rows that were built from the parsed elements.</summary>
    ///
    ///
    private ItemList2<NodeList> rowPool;

    ///
    /// <summary>
    /// This variable keeps a list of elements and what column they belong to.
    /// This is used to make sure duplicate element names are separated
    /// into their own columns.</summary>
    ///
    ///
    private RenameMap<string, int> columnIndexes;

    ///
    /// <summary>
    /// This variable keeps track of the different elements while parsing.  Certain
    /// columns are only used once per object, so a null value needs to be added if the
    /// element isn't encountered.
    /// Map: [Element path]: [element col idx]
    /// </summary>
    private RenameMap<string,ItemList2<int>> pathColumns;

    private ItemList2<int> currentColumns;

    /// <summary>
    /// This variable keeps track of array aliases. I.E. If an XPath CustomXPath=c1 is provided, I need to correlate
    /// the value of c1 to the NON custom path.
    /// </summary>
    private RenameMap<string,string> headers;

    // Determines how column names are built from the path.
    private int pathMode = NodeNone;

    // Determines how several values for the same column are stored.
    private int outputMode = OutputPlain;

    // Path delimiter to use when writing out the values of the stack. I.E. Path1>Path2>Path3
    private char pathDelimiter = '.';

    // CSV Delimiter
    private String columnSeparator = ",";

    // Determines whether the path should be upper or lower case.  Some people have difficulty
    // if the case doesn't match
    private bool lowerCase = true;

    // Determines whether column names are mapped back to their paths.
    private bool recordHeaders = false;

    // Determines whether a custom value table is used
    private bool customTable = false;

    internal ItemList2<int> nullIndexes = new ItemList2<int>();

    internal bool hasNullIndexes = false;

    /// <summary>
    /// Constructor
    /// </summary>
    public TableRowWriter() {
      this.valueTable = new OrderedMap();
      this.currentNode = new PathNode2();
      this.rowPool = new ItemList2<NodeList>();
      this.columnIndexes = new RenameMap<string, int>();
      this.pathColumns = new RenameMap<string, ItemList2<int>>();
      this.currentColumns = new ItemList2<int>();
      this.headers = new RenameMap<string, string>();
    }

    /// <summary>
    /// This function is used to override the CSV Value Delimiter
    /// </summary>
    public void SetColumnSeparator(String separator){
      this.columnSeparator = separator;
    }
    /// <summary>
    /// Used to set a custom hashtable.
    /// </summary>
    public void UseValueTable(OrderedMap table)
    {
      this.valueTable = table;
      this.customTable = true;
    }

    /// <summary>
    /// Returns the path of the current element.
    /// </summary>
    public String GetCurrentPathName() {
      String r = this.currentNode.GetName();

      return r;
    }

    /// <summary>
    /// used to get the column table.
    /// </summary>
    public OrderedMap GetValueTable() {
      OrderedMap r = this.valueTable;

      return r;
    }

    public RenameMap<string, string> GetHeaders() {
      RenameMap<string, string> r = this.headers;

      return r;
    }

    /// Used to check if arrays are being used in the stack.
    ///
    public bool HasRows() {
      bool r = (this.rowPool.V() > 0);

      return r;
    }

    /// Removes an array from the array pool and Returns it.
    ///
    public NodeList TakeFirstRow() {
      NodeList c = this.rowPool.n (0);
      this.rowPool.l (0);

      NodeList r = c;

      return r;
    }

    /// Returns whether the stack is empty or not
    ///
    public bool HasCurrentPath() {
      bool r = (this.currentNode.GetParent() != null);

      return r;
    }

    /// <summary>
    /// This method pushes an element onto the stack
    /// </summary>
    public void EnterPath(string path) {
      bool flag;
      // Re-entering a known path reuses its column list, and entering the path that is already on
      // top adds no new level.
      flag = this.pathColumns.ContainsKey(path);
      if (flag) {
        this.currentColumns = this.pathColumns.h(path);
        flag = this.currentNode.GetName().Equals(path);
        if (flag) {
          return;
        }
      } else {
        // Columns collected at the top level before any path is entered are kept under the empty
        // key, so FillRow can find them for the root node.
        flag = this.HasCurrentPath() || this.currentColumns.V() <= 0;
        if (!flag) {
          this.pathColumns.X ("", this.currentColumns);
        }
        this.currentColumns = new ItemList2<int>();
        this.pathColumns.X (path, this.currentColumns);
      }
      PathNode2 node = new PathNode2();
      node.SetName (path);
      node.SetParent(this.currentNode);
      this.currentNode.AddChild (node);
      this.currentNode = node;
    }

    /// <summary>
    /// Pops an element off the stack and clears the temporary element variable
    /// </summary>
    public void LeavePath() {
      this.ExitPath (this.currentNode.GetName());
    }

    /// <summary>
    /// The function pops an element off the stack.
    /// </summary>
    public void ExitPath(string path) {
      bool flag;

      flag = this.HasCurrentPath();
      if (!flag) {
        return;
      }

      this.currentNode = this.currentNode.GetParent();
      flag = this.hasNullIndexes;
      if (flag) {
        // On exit, this path's columns are toggled in nullIndexes by T; a later write to one of
        // them is then stored as a list after a leading null.
        System.Collections.IEnumerator items = this.currentColumns.GetEnumerator();
        try {
          while (items.MoveNext()) {
            Int32 index = (Int32)items.Current;
            this.nullIndexes.T(index);
          }
        } finally {
          if (items is IDisposable) {
            ((IDisposable)items).Dispose();
          }
        }
        flag = this.nullIndexes.V() == 0;
        if (flag) {
          this.hasNullIndexes = false;
        }
      }
      flag = this.HasCurrentPath();
      if (!flag) {
        // The last open path has closed, so the collected tree is turned into rows and a fresh
        // column list is started.
        this.BuildRows(this.currentNode);

        this.currentColumns = new ItemList2<int>();
      } else {
        this.currentColumns = this.pathColumns.h(this.currentNode.GetName());
      }
    }

// Table names are optional to support different database providers.
    public void AddColumn(string path, string value) {
      this.AddColumnWithFormat(path, null, value);
    }

    public void AddColumnWithFormat(string path, string name, string value) {
      this.RegisterColumn(path, null, name, value);
    }

    /// <summary>
    /// This function is different than the operation in the JsonStream API.
    /// Rather than returning the value, it will store it in a temporary variable
    /// until the object is parsed, then it writes all the data into rows.  This allows
    /// dynamic fields to be defined and join queries to work and allows proper split up
    /// of database updates.
    /// </summary>
    /// <param name="path">
    /// The XPath the value will be stored for, so that the data can be identified.</param>
    /// <param name="prefix">
    /// The prefix for the column name.</param>
    /// <param name="name">
    /// The column name; computed from the path if empty.</param>
    /// <param name="value">
    /// The value of the element. </param>
    public void RegisterColumn(string path, string prefix, string name, string value) {
      int index = -1;
      bool flag;
      // A path gets a column the first time it is seen; after that, its stored index is reused.
      flag = !this.columnIndexes.ContainsKey(path);
      if (flag) {
        flag = ExpressionUtil.qV(name);
        if (flag) {
          name = ExpressionUtil.hn(this.ComputeColumnName(path));
        }
        flag = !ExpressionUtil.qV(prefix);
        if (flag) {
          name = prefix + name;
        }
        flag = this.lowerCase;
        if (flag) {
          name = name.ToLower();
        }

        String parentPath = this.GetCurrentPathName();
        String columnName = name;
        // When the column name is already taken inside a nested path, a parent segment is put in
        // front of it for each step up, until the name is free or the path has no more slashes.
        bool exists = parentPath.IndexOf('/') > -1 && this.valueTable.ContainsKey (columnName);
        while (exists) {
          int slash = parentPath.LastIndexOf('/');
          parentPath = StringUtil2.i(parentPath, 0, slash);
          columnName = NormalizePath(GetCurrentPathName().Substring(slash + 1), this.pathDelimiter) + this.pathDelimiter + name;
          flag = this.lowerCase;
          if (flag) {
            columnName = columnName.ToLower();
          }
          exists = parentPath.IndexOf('/') > -1 && this.valueTable.ContainsKey (columnName);
        }
        name = columnName;
        index = this.valueTable.M();
        this.AddColumnIndex(path, index);
        this.AddToValueTable(name, index);

        // The limit is checked after the column is added, so the failing call leaves a table
        // holding 250001 entries.
        flag = this.valueTable.M() > 250000;
        if (flag) {
          throw new LogException("OutputNode", "Too many columns have been identified.  Please ensure your path is set correctly based on the file structure.");
        }

        this.currentColumns.Add (index);
        flag = this.recordHeaders;
        if (flag) {
          // The header map links the final column name back to the source path.
          this.headers.X(lowerCase ? name.ToLower() : name, path);
        }
      } else {
        index = this.columnIndexes.h(path);
      }

      this.WriteValue (this.currentNode, index, value);
    }

    /// <summary>
    /// This method uses the hashtable to keep track of the number of columns that the
    /// JSONPath operation has identified.  Block locks are used to synchronize access to
    /// prevent duplicate columns from being written.  The performance shouldn't
    /// be affected much since there are only a few statements, and only
    /// get called if the column hasn't been identified or the table has already
    /// been seeded.
    /// </summary>
    private void AddToValueTable(string name, int index) {
      bool flag;
      OrderedMap table = null;

      flag = this.customTable;
      if (flag) {
        // A table supplied from outside may be shared, so writes to it are done under a lock on
        // the table itself.
        lock (table = this.valueTable) {
          this.valueTable.q(this.lowerCase ? name.ToLower() : name, index);
        }
      } else {
        this.valueTable.q(this.lowerCase ? name.ToLower() : name, index);
      }
    }

    /// <summary>
    /// This method adds an element to the columns map.
    /// </summary>
    private void AddColumnIndex(string path, int index) {
      bool flag;
      RenameMap<string,int> map = null;

      flag = this.customTable;
      if (flag) {
        lock (map = this.columnIndexes) {
          this.columnIndexes.X (path, index);
        }
      } else {
        this.columnIndexes.X (path, index);
      }
    }

    /// <summary>
    /// This function removes a value from the stack.  This is used when the XPath search checks deeper values
    /// which we don't want to include.  For example
    /// .*.text will return Element1, Element2, ... we just want Element1 and not it's child elements.
    /// </summary>
    public void RemoveColumn(string path) {
      bool flag;
      flag = this.columnIndexes.ContainsKey(path);
      if (flag) {
        int index = this.columnIndexes.h (path);
        // Only rows already built are cleared, and only when no path is open, matching the way
        // WriteValue spreads values.
        this.currentNode.GetValues().e(null, index);
        flag = this.HasCurrentPath();
        if (!flag) {
          for (int r = 0; r < this.rowPool.V(); r++) {
            this.rowPool.n(r).e(null, index);
          }
        }
      }
    }

    /// <summary>
    /// This method writes the values from the stack into the element Arrays.
    /// It uses the arrays to keep track of the element indicies.
    /// </summary>
    private void WriteValue(PathNode2 node, Int32 index, string value) {
      this.StoreValue (node.GetValues(), index, value, true);
      bool flag;
      flag = this.HasCurrentPath();
      if (!flag) {
        // A value written while no path is open also goes into every pending row, not only the
        // current node.
        for (int i = 0; i < this.rowPool.V(); i++) {
          this.StoreValue (this.rowPool.n(i), index, value, false);
        }
      }
    }

    private void StoreValue(NodeList row, int index, string value, bool isCurrent) {
      bool flag;
      // The row is grown so that the index fits; unused slots are left as null.
      flag = index < row.g();
      if (!flag) {
        row.K (index + 1);
      }

      object existing = row.g (index);
      flag = existing == null;
      if (flag) {
        int nullPosition = -1;
        flag = isCurrent;
        if (flag) {
          // Null tracking applies only to the current node; copies written into pending rows never
          // change nullIndexes.
          nullPosition = this.hasNullIndexes ? this.nullIndexes.IndexOf (index) : -1;
        }
        flag = nullPosition >= 0;
        if (flag) {

          // Nested output joins repeated values into one separated string with "[null]" marking
          // nulls; plain output keeps them as a NodeList.
          flag = this.outputMode == TableRowWriter.OutputNested;
          if (flag) {
            flag = value == null;
            if (flag) {
              value = "[null]";
            }
            row.e("[null]" + this.columnSeparator + value, index);
          } else {
            NodeList list = new NodeList();
            list.Add (null);
            list.Add (value);
            row.e (list, index);
          }
          flag = isCurrent;
          if (flag) {
            this.nullIndexes.q (nullPosition);
            flag = this.nullIndexes.V() == 0;
            if (flag) {
              this.hasNullIndexes = false;
            }
          }
        } else {
          row.e (value, index);
          // Writing a null into an empty slot records it, so a later value for the same column
          // keeps the null in front of it.
          flag = isCurrent && value == null;
          if (flag) {
            this.nullIndexes.Add (index);
            this.hasNullIndexes = true;
          }
        }
      } else {
        flag = existing is NodeList;
        if (flag) {
          ((NodeList)existing).Add (value);
        } else {
          flag = this.outputMode == TableRowWriter.OutputNested;
          if (flag) {
            flag = value == null;
            if (flag) {
              value = "[null]";
            }
            row.e((string)existing + this.columnSeparator + value, index);
          } else {
            NodeList list = new NodeList();
            list.Add ((string)existing);
            list.Add (value);
            row.e (list, index);
          }
        }
      }
    }

    /// <summary>
    /// This method uses the stack to build the column arrays.
    /// </summary>
    private void BuildRows(PathNode2 node) {
      this.CollectRows (node, this.rowPool, (ItemList2<NodeList>)null);
    }

    /// <summary>
    /// This method recursively goes through the stack and writes the data
    /// based on Array Type.
    /// </summary>
    private void CollectRows(PathNode2 node, ItemList2<NodeList> rows, ItemList2<NodeList> previous) {
      int r = node.GetChildren().V();
      bool flag;
      flag = r > 0;
      if (flag) {
        // Merged nodes group consecutive children by name; each new group gets the rows of the
        // group before it, so they can be joined.
        flag = node.IsMerged();
        if (flag) {
          ItemList2<NodeList> s = new ItemList2<NodeList>();
          string t;
          t = node.GetChildren().n(0).GetName();

          for (int aa = 0; aa < r; aa++) {
            PathNode2 child = node.GetChildren().n(aa);
            flag = !t.Equals(child.GetName());
            if (flag) {
              previous = s;
              s = new ItemList2<NodeList>();
              t = child.GetName();
            }
            int y = s.V();
            this.CollectRows (child, s, previous);
            // Only the rows this child just added (from index y onward) are filled with the
            // parent's column values.
            for (int z = y; z < s.V(); z++) {
              this.FillRow(s.n(z), node.GetValues(), node.GetName());
            }
          }
          for (int ae = 0; ae < s.V(); ae++) {
            rows.Add (s.n (ae));
          }
          s.Clear();
        } else {
          for (int ac = 0; ac < r; ac++) {
            int ad = rows.V();
            this.CollectRows (node.GetChildren().n(ac), rows, previous);
            for (int ag = ad; ag < rows.V(); ag++) {
              this.FillRow (rows.n(ag), node.GetValues(), node.GetName());
            }
          }
        }
      } else {
        flag = previous != null;
        if (flag) {
          for (int ah = 0; ah < previous.V(); ah++) {
            // A leaf in a later group produces one joined row for each row of the group before it.
            rows.Add (this.MergeRow (previous.n(ah), node.GetValues(), node.GetName()));
          }
        } else {
          flag = this.pathMode == TableRowWriter.PathModeFull;
          if (flag) {
            flag = node.GetValues().g() > 0;
            if (flag) {
              rows.Add (node.GetValues());
            }
          } else {
            // In the default path mode, a leaf with no values of its own still becomes a row when
            // its parent is named and has values.
            flag = node.GetValues().g() > 0 || (node.GetParent() != null && !ExpressionUtil.qV(node.GetParent().GetName()) && node.GetParent().GetValues().g() > 0);
            if (flag) {
              rows.Add (node.GetValues());
            }
          }
        }
      }
      node.Detach();
    }

    /// <summary>
    /// Copies row and overlays only the columns registered under path, leaving the original row
    /// unchanged.
    /// </summary>
    private NodeList MergeRow(NodeList row, NodeList values, string path){
      NodeList c = new NodeList();
      c.u (row);
      int q = values.g();
      int r;
      ItemList2<int> t;
      bool flag;

      flag = q > c.g();
      if (flag) {
        c.K (q);
      }

      t = this.pathColumns.h(path);

      flag = t != null;
      if (flag) {
        r = t.V();
        // The row is grown so that the highest column index registered for the path fits.
        flag = r <= 0 || t.n(r - 1) < c.g();
        if (!flag) {
          c.K (t.n(r - 1) + 1);
        }
	      System.Collections.IEnumerator items = t.GetEnumerator();
	      try {
	        while (items.MoveNext()) {
	          Int32 index = (Int32)items.Current;
	          flag = index < q;
	      	  if (flag) {
			        c.e(values.g(index), index);
	      	  } else {
	          	c.e(null, index);
	      	  }
	      	}
		    } finally {
		    	if (items is IDisposable) {
		    		((IDisposable)items).Dispose();
		    	}
		    }
		  }
      return c;
    }

    /// <summary>
    /// Like MergeRow, but writes into the given row in place. Columns past the end of values are
    /// set to null.
    /// </summary>
    private void FillRow(NodeList row, NodeList values, string path){
      int q = values.g();
      int t;
      ItemList2<int> r;
      bool flag;

      flag = q > row.g();
      if (flag) {
        row.K (q);
      }

      r = this.pathColumns.h(path);

      flag = r != null;
      if (flag) {
        t = r.V();
        flag = t <= 0 || r.n(t - 1) < row.g();
        if (!flag) {
          row.K (r.n(t - 1) + 1);
        }

	      System.Collections.IEnumerator items = r.GetEnumerator();
	      try {
	        while (items.MoveNext()) {
	          Int32 index = (Int32)items.Current;
	          flag = q > index;
	         	if (flag) {
		        	row.e (values.g(index), index);
		        } else {
	          	row.e (null, index);
		        }
        	}
		    } finally {
		    	if (items is IDisposable) {
		    		((IDisposable)items).Dispose();
		    	}
        }
      }
    }
    /// <summary>
    /// This function resets the Hashtable, Column count, Stack, and Array Pool.
    /// </summary>
    public void ResetWriter() {
      // An externally supplied table and its column indexes survive a reset; only the writer's own
      // table is rebuilt.
      bool c = this.customTable;
      if (!c) {
        this.valueTable = new OrderedMap();
        this.columnIndexes.Clear();
      }
      this.rowPool.Clear();
      this.pathColumns.Clear();
      this.currentColumns.Clear();
      this.currentNode.Detach();
      this.currentNode = new PathNode2();
    }

    /// <summary>
    /// This function is used to relatively identify the base name of the token being parsed.
    /// </summary>
    public String ComputeColumnName(String path) {
      String name = "/";
      bool flag;
      flag = this.HasCurrentPath();
      if (flag) {
        int currentSlash = this.currentNode.GetName().LastIndexOf('/');
        int slash = path.LastIndexOf('/');
        flag = currentSlash == slash;
        if (flag) {
          flag = this.pathMode == TableRowWriter.PathModeFull;
          if (flag) {
            flag = slash == 0;
            if (flag) {
              name = StringUtil2.b(path, 1);
            } else {
              int attributeStart = path.LastIndexOf('@') + 1;
              flag = attributeStart > slash;
              if (flag) {
                name = StringUtil2.b(path, attributeStart);
                return NormalizePath(name, this.pathDelimiter);
              }
            }
          } else {
            flag = path.EndsWith ("/*");
            if (flag) {
              name = StringUtil2.i(path, 0, slash);
              slash = name.LastIndexOf('/');
              name = StringUtil2.b(name, slash + 1);
            } else {
              name = StringUtil2.b(path, slash + 1);
            }
          }
        }
        flag = slash > currentSlash && slash != path.Length - 1;
        if (flag) {
          name = StringUtil2.b(path, currentSlash + 1);
          flag = this.pathMode != TableRowWriter.PathModeFull || this.currentNode.GetName().Length > 1;
          if (flag) {
            name = StringUtil2.b(name, name.IndexOf('/')+1);
          }
        }
      } else {
        name = path;
      }
      flag = this.pathMode == TableRowWriter.PathModeFull && name.IndexOf('@') > 0;
      if (flag) {
        name = ExpressionUtil.jc(name, "@", this.pathDelimiter + "");
      }

      return NormalizePath(name, this.pathDelimiter);
    }

    /// <summary>
    /// Slashes and '[' become the delimiter and ']' is dropped; for example, with '.', "a/b[2]"
    /// gives "a.b.2". A backslash before a slash keeps that slash as a literal character.
    /// </summary>
    public static String NormalizePath(String path, Char delimiter) {
      Char[] chars = new Char[path.Length];
      Int32 length = 0;
      bool escaped = false;
      for (Int32 i = 0; i < path.Length; i++) {
        Char current = path[i];
        bool isSlash = current == '/' || current == '\\';
        if (isSlash) {
          // escaped stops an already-used escape from applying again to a second slash that
          // follows.
          bool afterEscape = length != 0 && chars[length - 1] == '\\' && !escaped;
          if (!afterEscape) {
            chars[length] = current == '\\' ? '\\' : delimiter;
            length++;
          } else {
            length--;
            chars[length] = current;
            length++;
            escaped = true;
            continue;
          }
        } else if (current == '[') {
          chars[length] = delimiter;
          length++;
        } else if (current != ']') {
          chars[length] = current;
          length++;
        }
        escaped = false;
      }

      String r = new String (chars, 0, length);
      return r;
    }
  }
}
