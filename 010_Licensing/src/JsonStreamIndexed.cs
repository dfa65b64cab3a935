/*
 * Turns a JSON token stream into table rows. keyBuffer holds the current path, and pathMarks
 * records where each segment starts. When that path equals rootKey, rowWriter starts a group; when
 * it equals parentKey, nestedWriter starts a membership whose entries columnIndex numbers. Values
 * under columnKey supply column names that later label nested values and rows. Reset handles names
 * and opening brackets, AppendText collects values, AppendLine writes values and closes groups,
 * and FlushRows and FlushNestedRows hand finished rows to rowSink or rowListener. After ParseError
 * is set, those callbacks return early.
 */
using System;

namespace Licensing {
    class JsonStreamIndexed : JsonUtilities, IStringSink {
        public static string ColumnNameKey = "columnname";
        public static int ColumnStateNone = 0;
        public static int ColumnStateIndexed = 1;
        /// <summary>
        /// Column names read from columnKey values, in the order seen; when a group is pending,
        /// nested values look up their name by columnIndex.
        /// </summary>
        protected internal ItemList2<string> columns;

        protected internal string rootKey;
        protected internal string columnKey;
        protected internal string parentKey;
        /// <summary>
        /// Path-to-column-name map applied to nested values, with its keys transformed according to
        /// LowercaseKeys.
        /// </summary>
        protected internal OrderedMap columnMap;
        protected internal OrderedMap nameMap;
        private string columnFormat;
        private string namePrefix;
        protected internal TableRowWriter rowWriter;
        protected internal TableRowWriter nestedWriter;
        protected internal CharBuffer valueBuffer;
        private JsonWriter scopeWriter;
        private CharBuffer rawBuffer;
        protected internal bool valuePending;
        protected internal CharBuffer keyBuffer;
        /// <summary>
        /// Start offset in keyBuffer of each pushed segment, indexed by pathDepth; Reset grows it
        /// before it can overflow.
        /// </summary>
        private int[] pathMarks;
        private int pathDepth;
        protected internal bool hasColumnMap;
        protected internal bool hasNameMap;
        /// <summary>
        /// ColumnStateIndexed makes FlushNestedRows label nested rows by positions in columns.
        /// </summary>
        private int columnState;
        /// <summary>
        /// Set once a rootKey group has begun or completed; it blocks starting another group and
        /// enables nested flushing and the lookup of names by columnIndex.
        /// </summary>
        internal bool hasRowPending;
        /// <summary>
        /// Position of the current entry in the membership; raised for each array item and reset to
        /// -1 when the membership ends.
        /// </summary>
        internal int columnIndex;
        protected internal IVariableScope rowSink;
        protected internal global::JsonWriter tokenStack;
        protected internal RowListener rowListener;
        protected internal bool isObjectStart;
        protected internal bool isArrayStart;

        public virtual void SetColumnMap(OrderedMap map) {
            // hasColumnMap is false for a null or empty map, so WriteValue and FlushNestedRows
            // then skip the map.
            this.columnMap = TransformKeys(map, base.LowercaseKeys);
            this.hasColumnMap = map != null && map.Size() > 0;
        }

        public virtual void AppendText(string text) {
            if (ParseError != null) {
                return;
            }
            try {
                // In tokenStack state 5 the text is not buffered and the value stays pending,
                // which WriteCurrentValue writes as null; in other states the unescaped text is
                // kept.
                if (this.tokenStack.State() == 5) {
                    this.valuePending = true;
                } else {
                    this.valueBuffer.Append(ExpressionUtil.Unescape(text, true));
                    this.valuePending = false;

                }
                // The unchanged text is also kept for an open scope.
                if (!this.scopeWriter.IsRoot()) {
                    this.rawBuffer.Append(text);
                }
            } catch (Exception ex) {
                ParseError = ex;
            }
        }

        public virtual void Reset(string name) {
            if (ParseError != null) {
                return;
            }
            try {

                // PushPath writes pathMarks[pathDepth + 1], so the array is doubled before that
                // index would run past its end; length 8 with pathDepth 7 grows to 16.
                if (this.pathDepth == this.pathMarks.Length - 1) {
                    this.GrowPathMarks();
                }
                this.isObjectStart = false;
                this.isArrayStart = false;
                if (name.Equals("{")) {
                    this.isObjectStart = true;
                } else if (name.Equals("[")) {
                    this.isArrayStart = true;
                } else {
                    // Names extend keyBuffer by "/name"; brackets leave it unchanged.
                    this.PushPath("/" + name);
                }
                if (this.isObjectStart || this.isArrayStart) {
                    // Before anything opens, leftover group rows are flushed when no group is open
                    // and none is pending; otherwise nested rows are flushed if no membership is
                    // open.
                    if (!this.rowWriter.HasCurrentPath() && !this.hasRowPending) {
                        this.FlushRows();
                    } else if (!this.nestedWriter.HasCurrentPath()) {
                        this.FlushNestedRows();
                    }
                    string path = this.keyBuffer.ToString();
                    //New Group
                    if (!this.hasRowPending && this.rootKey.Equals(path)) {
                        // The rootKey path starts a group only while none is pending.
                        this.rowWriter.EnterPath(path);
                        //New Map Membership
                    } else if (this.parentKey.Equals(path)) {
                        // The parentKey path opens a membership; when no scope is open and
                        // JsonUtilities reports it nested in an array, its text is captured in a
                        // scope and columnIndex advances.
                        this.nestedWriter.EnterPath(path);
                        if (this.scopeWriter.IsRoot() && JsonUtilities.IsNestedInArray(this.tokenStack, this.tokenStack.Size() - 1)) {
                            this.scopeWriter.PushScope(path);
                            this.columnIndex++;
                        }
                        // Before any group is pending, nested rows are set to be labelled by
                        // column position.
                        if (!this.hasRowPending) {
                            this.columnState = ColumnStateIndexed;
                        }

                    }
                    //Make the stack aim at the key buffer
                    if (!this.scopeWriter.IsRoot()) {
                        if (this.isArrayStart) {
                            this.scopeWriter.AppendAll(this.tokenStack.TokenAt(this.tokenStack.Size() - 2)); //'['

                        } else if (this.isObjectStart) {
                            this.scopeWriter.WriteAllNames(this.tokenStack.TokenAt(this.tokenStack.Size() - 2));
                        }
                    }
                }
                // Each token leaves the value pending, so a value written before any text arrives
                // becomes null.
                this.valuePending = true;
            } catch (Exception ex) {
                ParseError = ex;
            }
        }

        public virtual void AppendLine(string name) {
            if (ParseError != null) {
                return;
            }
            bool isArrayItem = false;
            // Index of the top of tokenStack; 0 means the outermost level.
            int last = this.tokenStack.Size() - 1;
            try
            {
                if (!this.scopeWriter.IsRoot())
                {
                    if (name.Equals("]"))
                    {
                        //Passed family - rewind
                        this.scopeWriter.CloseScopes();
                        // A finished scope is written as one value, and the method returns here,
                        // skipping the group handling below; the finally block still clears
                        // rawBuffer.
                        if (this.scopeWriter.CurrentIsFirst()) {
                            this.WriteValue(this.scopeWriter.CurrentName(), this.scopeWriter.CurrentText());
                            this.scopeWriter.PopScope();
                            return;
                        }
                    }
                    else if (name.Equals("}"))
                    {
                        this.scopeWriter.FlushAll();
                        if (this.scopeWriter.CurrentIsFirst())
                        {
                            this.WriteValue(this.scopeWriter.CurrentName(), this.scopeWriter.CurrentText());
                            this.scopeWriter.PopScope();
                            return;
                        }
                    }
                    else
                    {
                        // Values, meaning an empty name or a state other than 0 or 1, are added to
                        // the scope as name/raw-text pairs.
                        if (ExpressionUtil.IsEmpty(name) || (this.tokenStack.State() != 0 && this.tokenStack.State() != 1))
                        {

                            if (!this.scopeWriter.CurrentIsFirst())
                            {
                                this.scopeWriter.AddAllPairs(name, this.rawBuffer.ToString());
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ParseError = ex;
            }
            finally
            {
                this.rawBuffer.SetLength(0);
            }


            // Closing brackets, and any token at the outermost level, end structures.
            if (name.Equals("}") || name.Equals("]") || last == 0) {
                // Leaving the group path flushes its rows; if columnKey is empty or equals
                // rootKey, hasRowPending is set so no later group starts.
                if (this.rowWriter.HasCurrentPath() && this.keyBuffer.ToString().Equals(this.rowWriter.GetCurrentPathName())) {
                    try
                    {
                        //Group complete
                        this.rowWriter.LeavePath();
                        this.FlushRows();
                        if (ExpressionUtil.IsEmpty(this.columnKey) || this.columnKey.Equals(this.rootKey)) {
                            //New group on next complex type
                            this.hasRowPending = true;
                        }
                    } catch (Exception ex) {
                        ParseError = ex;
                    }
                    //Map Membership complete
                } else if (this.nestedWriter.HasCurrentPath() && this.keyBuffer.ToString().Equals(this.nestedWriter.GetCurrentPathName())) {
                    try {
                        this.nestedWriter.LeavePath();
                        this.columnIndex = -1;
                    } catch (Exception ex) {
                        ParseError = ex;
                    }
                    //Group not complete, because no map membership - forget it.
                } else if (this.rowWriter.HasRows()) {
                    try
                    {
                        this.FlushRows();
                    }
                    catch (Exception ex)
                    {
                        ParseError = ex;
                    }
                }

                // At the outermost level, nested rows are flushed and the path is popped.
                if ((last == 0)) {
                    try
                    {
                        this.FlushNestedRows();
                        this.PopPath();
                    }
                    catch (Exception ex)
                    {
                        ParseError = ex;
                    }
                }
            } else {
                // An empty name marks an array item. Under the group path, the group is left,
                // flushed and re-entered at the same path, so each item becomes its own row;
                // inside a membership, columnIndex moves to the next entry.
                if (ExpressionUtil.IsEmpty(name)) {
                    isArrayItem = true;
                    if (this.rowWriter.HasCurrentPath() && this.keyBuffer.ToString().Equals(this.rowWriter.GetCurrentPathName()))
                    {
                        try
                        {
                            //Group complete - rollback
                            this.rowWriter.LeavePath();
                            this.FlushRows();
                            this.rowWriter.EnterPath(this.keyBuffer.ToString());
                        }
                        catch (Exception ex)
                        {
                            ParseError = ex;
                        }
                    }
                    else if (this.nestedWriter.HasCurrentPath())
                    {
                        this.columnIndex++;
                    }
                }
                // A named token at rootKey marks a group as pending.
                if (!this.hasRowPending && !isArrayItem && this.keyBuffer.ToString().Equals(this.rootKey)) {
                    this.hasRowPending = true; //Start new group
                }
                // In tokenStack state 0 or 1, a named token writes nothing and only its path
                // segment is removed.
                if (!isArrayItem && (this.tokenStack.State() == 1 || this.tokenStack.State() == 0)) {
                    this.PopPath();
                } else {
                    bool written;
                    try
                    {
                        // Otherwise the value is written, and if a scope was open when it was
                        // written, that scope is popped.
                        written = this.WriteCurrentValue();
                        if (written && !this.scopeWriter.IsRoot())
                        {

                            this.scopeWriter.PopScope();

                        }
                    }
                    catch (Exception ex)
                    {
                        ParseError = ex;
                    }
                    this.valueBuffer.SetLength(0);

                    this.valuePending = true;
                    // The path segment is kept only for an array item whose top token is '[';
                    // every other case pops it.
                    if (!isArrayItem || !this.tokenStack.TokenAt(last).Equals("["))
                    {
                        this.PopPath();
                    }
                }
            }
        }

        public void InsertText(int index, string text) {
        }

        public void OnRawName(string name) {

        }

        public void OnRawValue(string value) {
        }

        protected internal virtual bool WriteCurrentValue() {
            // A value still pending, after a Reset or text received in state 5, is written as
            // null.
            bool written = WriteValue(this.keyBuffer.ToString(), this.valuePending ? null : this.valueBuffer.ToString());
            return written;
        }

        protected internal virtual bool WriteValue(string path, string value) {
            string column;
            bool written;
            // Inside a group, a value at columnKey is a column name read from valueBuffer. It is
            // replaced by its nameMap entry or else prefixed, so namePrefix "p" and value "Price"
            // give "p:Price". It is then recorded in columns and written with columnFormat; any
            // other value is written as it is.
            if (this.rowWriter.HasCurrentPath()) {
                if (this.columnKey.Equals(path)) {
                    column = this.valueBuffer.ToString();
                    //See if mapped - get the mappedName
                    if (this.hasNameMap && this.nameMap.ContainsKey(column)) {
                        column = (string)this.nameMap.Get(column);
                    } else if (!ExpressionUtil.IsEmpty(this.namePrefix)) {
                        //prefix map
                        column = this.namePrefix + ":" + column;

                    }
                    this.columns.Add(column);
                    this.rowWriter.AddColumnWithFormat(path, this.columnFormat, column);

                    written = true;
                } else {
                    //referenced class name (for querying data within groups)
                    this.rowWriter.AddColumn(path, value);
                    written = true;
                }
            } else if (this.hasColumnMap && this.columnMap.ContainsKey(path)) {

                // Outside a group, a path found in the column map is written to nestedWriter under
                // its mapped name.
                this.nestedWriter.AddColumnWithFormat(path, (string)this.columnMap.Get(path), value);
                written = true;
            } else if (this.nestedWriter.HasCurrentPath() && (this.scopeWriter.IsRoot() || this.scopeWriter.CurrentIsFirst())) {
                if (!this.hasRowPending) {
                    this.nestedWriter.AddColumn(path + "[" + this.columnIndex + "]", value);
                } else {
                    if (this.columnIndex < 0 || this.columnIndex >= this.columns.Size()) {
                        throw new LogException("JsonStreamRow", "Invalid column index (" + this.columnIndex +
                        ") for the identified columns (size = " + this.columns.Size() + ").");
                    }

                    this.nestedWriter.AddColumnWithFormat(path + "[" + this.columnIndex + "]", this.columns.Get(this.columnIndex), value);
                }
                written = true;
            } else {
                written = false;
            }
            return written;
        }

        protected internal void PushPath(string segment) {
            this.pathDepth += 1;
            // The current keyBuffer length is stored before the segment is added, so PopPath can
            // cut back exactly to it.
            this.pathMarks[this.pathDepth] = this.keyBuffer.Length();
            this.keyBuffer.Append(segment);
        }

        protected internal void PopPath() {
            // Truncates keyBuffer to the start of the last pushed segment.
            this.keyBuffer.SetLength(this.pathMarks[this.pathDepth]);
            this.pathDepth--;
        }


        private void FlushRows() {
            // Each row is taken from the front of rowWriter and given to a new rowSink row with
            // the writer's value table; it is committed unless a listener receives it.
            while (this.rowWriter.HasRows()) {
                IPropertyBag row = this.rowSink.NewRow();

                row.SetActive(true);
                row.SetList(this.rowWriter.TakeFirstRow());
                row.SetTable(this.rowWriter.GetValueTable());

                if (this.rowListener == null) {
                    this.rowSink.CommitRow();
                } else {
                    this.rowListener.OnRow(this.rowSink);
                }
            }
        }

        //Updates only the current map membership
        private void FlushNestedRows() {
            // Nested rows are held back until a group is pending.
            if (!this.hasRowPending) {
                return;
            }
            while (this.nestedWriter.HasRows()) {
                IPropertyBag row = this.rowSink.NewRow();
                row.SetActive(true);
                row.SetList(this.nestedWriter.TakeFirstRow());

                // Indexed rows use a table that maps each collected column name to its position,
                // so columns a, b give a:0, b:1. When the writer's table has more entries, mapped
                // names found in it are added with their indices.
                if (this.columnState == JsonStreamIndexed.ColumnStateIndexed) {
                    //Use the column indexes defined in grid
                    OrderedMap indexes = new OrderedMap();
                    for (int i = 0; i < this.columns.Size(); i++) {
                        indexes.Put(this.columns.Get(i), i);
                    }

                    if (this.hasColumnMap && this.nestedWriter.GetValueTable().Size() > this.columns.Size()) {
                        //Get the rest
                        KeyIterator keys = this.columnMap.Keys();
                        while (keys.HasNext()) {
                            string key = (string)keys.Next();
                            string mapped = base.LowercaseKeys ? ((string)this.columnMap.Get(key)).ToLower() : (string)this.columnMap.Get(key);
                            if (this.nestedWriter.GetValueTable().ContainsKey(mapped)) {
                                indexes.Put(mapped, (int)this.nestedWriter.GetValueTable().Get(mapped));
                            }
                        }
                    }

                    row.SetTable(indexes);
                    // The writer is switched to this table before the row's table is set from the
                    // writer below.
                    this.nestedWriter.UseValueTable(indexes);

                }
                row.SetTable(this.nestedWriter.GetValueTable());
                if (this.rowListener == null) {
                    this.rowSink.CommitRow();
                } else {
                    this.rowListener.OnNestedRow(this.rowSink);
                }
            }
        }

        private void GrowPathMarks() {
            // Only slots up to pathDepth are copied; later pushes fill the rest.
            int size = this.pathMarks.Length * 2;
            int[] marks = new int[size];
            int i = 0;
            while (i <= this.pathDepth) {
                marks[i] = this.pathMarks[i];
                i++;
            }
            this.pathMarks = marks;
        }
    }
}
