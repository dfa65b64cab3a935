/*
 * Two streaming XML-to-column readers that react to element start and end callbacks from their
 * base classes and write values through Writer. XmlStreamIndexed matches element paths, including
 * array-indexed and [0]-renamed forms, against a path filter and an aggregate filter. Matched
 * elements are pushed on elementStack, and when they close, their output is grouped by name in
 * pendingValues and written as one concatenated column per key at the record root, on FlushRecords
 * or on Finish. In aggregate mode it also follows repeated elements with a single ElementCursor,
 * which is written out once an element with a different path starts. XmlStreamFlatten instead
 * builds a PathBuilder tree for each record during parsing and writes it only in Flush, emitting
 * plain, grouped, concatenated or indexed columns according to each path's state in the node's
 * index map.
 */
namespace Licensing {
    internal class XmlStreamIndexed : XmlStreamAggregate {
        private bool aggregateMode;
        private bool cursorOption;
        private bool hasAggregateFilter;
        /// <summary>
        /// Aggregate filter with keys converted by ConvertTable using LowerCaseKeys; null or empty
        /// leaves hasAggregateFilter false and turns off the stack logic in BeginElement.
        /// </summary>
        private OrderedMap aggregateFilter;
        protected internal bool isIndexed;
        protected internal bool hasZeroIndex;
        protected internal bool hasAggregates;
        private ElementStack elementStack;
        /// <summary>
        /// Output waiting to be written, keyed by element or cursor name; each list is concatenated
        /// in insertion order into one column value and then cleared.
        /// </summary>
        private RenameMap<string, ItemList2<string>> pendingValues;
        /// <summary>
        /// Filter paths not yet seen in the document; entries are removed as they are met, and once
        /// it is empty, or is dropped on a match, trackingPaths turns off.
        /// </summary>
        private OrderedMap remainingPaths;
        private bool trackingPaths;
        /// <summary>
        /// Paths found to repeat under the record root, mapped to the root path; WriteElementValue
        /// writes values for these paths with the flag set.
        /// </summary>
        private RenameMap<string, string> aggregatePaths;
        /// <summary>
        /// The one open cursor over a repeating filtered element, or null; it is replaced whenever
        /// a new filtered element starts and is written out when a different path begins.
        /// </summary>
        private ElementCursor cursor;
        /// <summary>
        /// Attributes of the last filter-matched element, kept in step with attributeValues by
        /// index so they can be copied onto stack entries pushed for its children.
        /// </summary>
        private ItemList2<string> attributeNames;
        private ItemList2<string> attributeValues;
        public override void Initialize(ColumnList<string> columns) {
            base.Initialize(columns);
            // If aggregate mode is off when Initialize runs, any path tracking set up earlier by
            // ApplyFilter is discarded.
            if (!aggregateMode) {
                trackingPaths = false;
                if (remainingPaths != null) {
                    remainingPaths.Clear();
                }
                remainingPaths = null;
            }
        }
        public override void Finish() {
            // Values still pending from the last record would otherwise never reach the writer, so
            // they are written before the base class finishes.
            if (hasAggregateFilter) {
                this.WritePendingValues();
            }
            base.Finish();
        }
        public override void SetAggregateMode(bool enabled) {
            aggregateMode = enabled;
        }
        public override void ApplyFilter(OrderedMap filter) {
            base.ApplyFilter(filter);
            if (HasFilter) {
                // Every filter key starts out as unseen; the map's values are unused placeholders.
                remainingPaths = new OrderedMap(PathFilter.Size());
                KeyIterator keys = PathFilter.GetKeys();
                while (keys.HasNext()) {
                    remainingPaths.Put((string)keys.Next(), "");
                }
                trackingPaths = true;
            } else {
                trackingPaths = false;
            }
        }
        public override void ApplyAggregateFilter(OrderedMap filter) {
            // Each key may carry an @attribute suffix and [n] indexes; these decide isIndexed,
            // hasAggregates and hasZeroIndex, which BeginElement uses to pick which lookups to
            // try.
            aggregateFilter = ConvertTable(filter, LowerCaseKeys, false);
            hasAggregateFilter = aggregateFilter != null && aggregateFilter.Size() > 0;
            if (hasAggregateFilter) {
                KeyIterator keys = aggregateFilter.GetKeys();
                while (keys.HasNext()) {
                    string path = (string)keys.Next();
                    string attribute = "";
                    // The attribute part keeps its '@'; for "/r/a[0]@id" path becomes "/r/a[0]"
                    // and attribute "@id". An '@' at position zero is not split off.
                    int at = path.IndexOf('@');
                    if (at > 0) {
                        attribute = StringUtil2.Substring(path, at);
                        path = StringUtil2.Substring(path, 0, at);
                    }
                    // A key ending in an index, such as "/r/a[2]", enables the item-path lookup in
                    // BeginElement.
                    if (!hasAggregates && path.EndsWith("]")) {
                        hasAggregates = true;
                    }
                    if (path.IndexOf('[') > 0) {
                        isIndexed = true;
                        // When this block runs, plainPath drops every "[0]" and ArrayRenames maps
                        // it (with the attribute) to the indexed form, so later lookups by the
                        // plain array path resolve to the filter key.
                        if (path.IndexOf("[0]") < path.Length - 3) {
                            hasZeroIndex = true;
                            string plainPath = ExpressionUtil.Replace(path, "[0]", "");
                            if (path.EndsWith("[0]")) {
                                path = StringUtil2.Substring(path, 0, path.Length - 3);
                            }
                            ArrayRenames.Put(plainPath + attribute, path + attribute);
                        }
                    }
                }
            }
        }
        public override void BeginElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            if (Error != null) {
                return;
            }
            // Snapshot taken before base.BeginElement runs; TrackAggregateElement receives this
            // value, not one read after the base call.
            string arrayPath = ArrayPath.ToString();
            try {
                // The previous cursor must be flushed before the base class moves to the new
                // element; a failure is kept in Error and the element is skipped.
                if (aggregateMode) {
                    CloseCursorIfMoved(uri, localName, qualifiedName, isEmpty);
                }
            } catch (System.Exception ex) {
                Error = ex;
                return;
            }
            base.BeginElement(uri, localName, qualifiedName, isEmpty);
            if (Writer.IsInRecord()) {
                try {
                    if (hasAggregateFilter) {
                        // Up to three keys are tried for the new element: the current path, the
                        // array path (renamed when a [0] alias exists) and that array path with
                        // the second-to-last Names entry as an index. Each is pushed at most once.
                        string currentPath = CurrentPath.ToString();
                        if (aggregateFilter.ContainsKey(currentPath)) {
                            if (elementStack.IsEmpty() || !elementStack.ContainsName(currentPath)) {
                                elementStack.Push(currentPath);
                            }
                        }
                        if (isIndexed) {
                            string indexedPath = ArrayPath.ToString();
                            if (hasZeroIndex) {
                                if (ArrayRenames.ContainsKey(indexedPath)) {
                                    indexedPath = ArrayRenames.Get(indexedPath);
                                }
                            }
                            if (aggregateFilter.ContainsKey(indexedPath)) {
                                if (elementStack.IsEmpty() || !elementStack.ContainsName(indexedPath)) {
                                    elementStack.Push(indexedPath);
                                }
                            }
                            if (hasAggregates) {
                                string itemPath = indexedPath + "[" + Names.Get(Names.Size() - 2) + "]";
                                if (aggregateFilter.ContainsKey(itemPath)) {
                                    if (elementStack.IsEmpty() || !elementStack.ContainsName(itemPath)) {
                                        elementStack.Push(itemPath);
                                    }
                                }
                            }
                        }
                        // Every open stack entry takes the new element's local name and, when
                        // RequiresFlush is set, each of its attributes.
                        if (!elementStack.IsEmpty()) {
                            elementStack.SetAllNames(localName);
                            if (RequiresFlush) {
                                int count = Options.Size();
                                int i = 0;
                                while (i < count) {
                                    elementStack.SetAllAttributes(Options.GetName(i), Options.GetValue(i));
                                    i++;
                                }
                            }
                        }
                    }
                    if (aggregateMode) {
                        TrackAggregateElement(arrayPath, uri, localName, qualifiedName, isEmpty);
                    }
                } catch (System.Exception ex) {
                    Error = ex;
                }
            }
        }
        /// <summary>
        /// Stored errors stop all further processing; errors thrown here are also stored rather
        /// than raised.
        /// </summary>
        public override void FinishElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            if (Error != null) {
                return;
            }
            try {
                // Gives the buffered text to every open entry and closes them all, then pops each
                // closed entry from the top, appending its path output to pendingValues under its
                // name.
                if (!elementStack.IsEmpty()) {
                    elementStack.SetAllTexts(this.Buffer.ToString());
                    elementStack.CloseAll();
                    while (elementStack.IsTopClosed()) {
                        if (pendingValues.ContainsKey(elementStack.GetTopName())) {
                            pendingValues.Get(elementStack.GetTopName()).Add(elementStack.GetTopPath());
                        } else {
                            ItemList2<string> values = new ItemList2<string>();
                            values.Add(elementStack.GetTopPath());
                            pendingValues.Put(elementStack.GetTopName(), values);
                        }
                        elementStack.Pop();
                    }
                }
                // The cursor's node is finished with the buffered text. Its output is added to an
                // existing pending list, or starts a new one only when the name is a known
                // aggregate path.
                if (this.cursor != null) {
                    this.cursor.SetText(this.Buffer.ToString());
                    this.cursor.PopNode();
                    if (pendingValues.ContainsKey(this.cursor.GetName())) {
                        pendingValues.Get(this.cursor.GetName()).Add(this.cursor.ToString());
                    } else if (aggregatePaths.ContainsKey(this.cursor.GetName())) {
                        ItemList2<string> values = new ItemList2<string>();
                        values.Add(this.cursor.ToString());
                        pendingValues.Put(this.cursor.GetName(), values);
                    }
                }
                // Pending values are written as columns once the element closing is the record
                // root itself.
                if (Writer.IsInRecord() && pendingValues.Size() > 0 && CurrentPath.ToString().Equals(Writer.GetRootPath())) {
                    this.WritePendingValues();
                }
                base.FinishElement(uri, localName, qualifiedName, isEmpty);
            } catch (System.Exception ex) {
                Error = ex;
            }
        }
        /// <summary>
        /// Pending columns are written before the base class ends the record, so they land in the
        /// same record.
        /// </summary>
        protected internal override void FlushRecords() {
            if (Writer.IsInRecord() && pendingValues.Size() > 0) {
                this.WritePendingValues();
            }
            base.FlushRecords();
        }
        /// <summary>
        /// Marks the current paths as seen before deciding how to write; values under repeating
        /// aggregate paths go through WriteValueWithFlag with true.
        /// </summary>
        protected internal override void WriteElementValue(string value) {
            UpdateRemainingPaths();
            if (trackingPaths) {
                string path = ArrayPath.ToString();
                if (ArrayRenames.ContainsKey(path)) {
                    path = ArrayRenames.Get(path);
                }
                if (aggregatePaths.ContainsKey(path)) {
                    base.WriteValueWithFlag(value, true);
                } else {
                    base.WriteElementValue(value);
                }
            } else {
                base.WriteElementValue(value);
            }
        }
        /// <summary>
        /// Each key gets one column: its values joined with no separator, with the PathFilter entry
        /// for that key as the column's second argument. The map is empty afterwards.
        /// </summary>
        private void WritePendingValues() {
            KeyIterator keys = pendingValues.GetKeys();
            while (keys.HasNext()) {
                string key = (string)keys.Next();
                ItemList2<string> values = pendingValues.Get(key);
                CharBuffer text = new CharBuffer();
                foreach (string value in values) {
                    text.Append(value);
                }
                Writer.WriteColumn(key, (string)PathFilter.Get(key), text.ToString());
            }
            pendingValues.Clear();
        }
        /// <summary>
        /// Removes the current path, the array path (renamed through ArrayRenames when
        /// HasZeroIndex) and, with HasSingleItems, the array path indexed by Names.Top() from the
        /// unseen set.
        /// </summary>
        private void UpdateRemainingPaths() {
            if (trackingPaths && remainingPaths != null) {
                string currentPath = CurrentPath.ToString();
                if (remainingPaths.ContainsKey(currentPath)) {
                    remainingPaths.Remove(currentPath);
                }
                string path = ArrayPath.ToString();
                if (HasZeroIndex) {
                    if (ArrayRenames.ContainsKey(path)) {
                        path = ArrayRenames.Get(path);
                    }
                }
                if (this.HasSingleItems) {
                    string itemPath = path + "[" + Names.Top() + "]";
                    if (remainingPaths.ContainsKey(itemPath)) {
                        remainingPaths.Remove(itemPath);
                    }
                }
                if (HasArrayItems) {
                    if (remainingPaths.ContainsKey(path)) {
                        remainingPaths.Remove(path);
                    }
                }
                // Once every filter path has been seen, tracking stops and later calls return at
                // once.
                if (remainingPaths.Size() == 0) {
                    remainingPaths = null;
                    trackingPaths = false;
                }
            }
        }
        /// <summary>
        /// Runs only while tracking, with a cursor whose name has pending values. The incoming
        /// element's path is built like "/r/a[2]/b" when ArrayPath is set (the index only when
        /// Names.Top() is positive), else "current path/b".
        /// </summary>
        private void CloseCursorIfMoved(string uri, string localName, string qualifiedName, bool isEmpty) {
            if (trackingPaths && aggregatePaths.Size() > 0 && this.cursor != null && pendingValues.ContainsKey(this.cursor.GetName())) {
                string path;
                if (ArrayPath.Length() > 0) {
                    path = ArrayPath.ToString() + (Names.Top() > 0 ? "[" + Names.Top() + "]" : "") + "/" + localName;
                } else {
                    path = CurrentPath.ToString() + "/" + localName;
                }
                // When the new element is not a continuation of the cursor's path, its pending
                // output is written as one column, removed from pendingValues, and the cursor is
                // reset and dropped.
                if (!this.cursor.GetName().Equals(path) && pendingValues.ContainsKey(this.cursor.GetName())) {
                    ItemList2<string> values = pendingValues.Get(this.cursor.GetName());
                    CharBuffer text = new CharBuffer();
                    foreach (string value in values) {
                        text.Append(value);
                    }
                    Writer.WriteColumn(this.cursor.GetName(), (string)PathFilter.Get(this.cursor.GetName()), text.ToString());
                    pendingValues.RemoveKey(this.cursor.GetName());
                    this.cursor.Reset();
                    this.cursor = null;
                }
            }
        }
        /// <summary>
        /// Called from BeginElement in aggregate mode. It pushes matching parent or array entries
        /// onto elementStack, or opens a cursor for an unseen filtered path, and records the
        /// element's attributes for later matches.
        /// </summary>
        private void TrackAggregateElement(string arrayPath, string uri, string localName, string qualifiedName, bool isEmpty) {
            if (trackingPaths) {
                bool matched = false;
                // Parent matching applies only below the record root and for parents already in
                // SeenPaths.
                if (ParentPath.Length > Writer.GetRootPath().Length) {
                    if (SeenPaths.ContainsKey(ParentPath)) {
                        if (PathFilter.ContainsKey(ParentPath)) {
                            if (elementStack.IsEmpty() || !elementStack.ContainsName(ParentPath)) {
                                elementStack.Push(ParentPath);
                                // The entry is named after the last segment of ParentPath and
                                // receives the attributes saved from the earlier matched element.
                                elementStack.SetNameAt(StringUtil2.Substring(ParentPath, ParentPath.LastIndexOf('/') + 1), elementStack.GetCount() - 1);
                                if (attributeNames.Size() > 0) {
                                    int i = 0;
                                    while (i < attributeNames.Size()) {
                                        elementStack.SetAttributeAt(attributeNames.Get(i), attributeValues.Get(i), elementStack.GetCount() - 1);
                                        i++;
                                    }
                                }
                                // A match ends the search for unseen paths, so remainingPaths is
                                // dropped here.
                                remainingPaths = null;
                                matched = true;
                            }
                        }
                        // Array lookups use the pre-element array path, renamed through
                        // ArrayRenames when a [0] alias exists; the item form appends the
                        // second-to-last Names entry as an index.
                        if (HasArrayItems) {
                            if (HasZeroIndex) {
                                if (ArrayRenames.ContainsKey(arrayPath)) {
                                    arrayPath = ArrayRenames.Get(arrayPath);
                                }
                            }
                            if (PathFilter.ContainsKey(arrayPath)) {
                                if (elementStack.IsEmpty() || !elementStack.ContainsName(arrayPath)) {
                                    elementStack.Push(arrayPath);
                                    elementStack.SetNameAt(StringUtil2.Substring(ParentPath, ParentPath.LastIndexOf('/') + 1), elementStack.GetCount() - 1);
                                    if (attributeNames.Size() > 0) {
                                        int i = 0;
                                        while (i < attributeNames.Size()) {
                                            elementStack.SetAttributeAt(attributeNames.Get(i), attributeValues.Get(i), elementStack.GetCount() - 1);
                                            i++;
                                        }
                                    }
                                    remainingPaths = null;
                                    matched = true;
                                }
                            }
                            if (this.HasSingleItems) {
                                string itemPath = arrayPath + "[" + Names.Get(Names.Size() - 2) + "]";
                                if (PathFilter.ContainsKey(itemPath)) {
                                    if (elementStack.IsEmpty() || !elementStack.ContainsName(itemPath)) {
                                        elementStack.Push(itemPath);
                                        elementStack.SetNameAt(StringUtil2.Substring(ParentPath, ParentPath.LastIndexOf('/') + 1), elementStack.GetCount() - 1);
                                        if (attributeNames.Size() > 0) {
                                            int i = 0;
                                            while (i < attributeNames.Size()) {
                                                elementStack.SetAttributeAt(attributeNames.Get(i), attributeValues.Get(i), elementStack.GetCount() - 1);
                                                i++;
                                            }
                                        }
                                        remainingPaths = null;
                                        matched = true;
                                    }
                                }
                            }
                        }
                    }
                    // The current element's attributes are saved whether or not it matched, so
                    // children pushed later can receive them.
                    if (RequiresFlush) {
                        attributeNames.Clear();
                        attributeValues.Clear();
                        int count = Options.Size();
                        int i = 0;
                        while (i < count) {
                            attributeNames.Add(Options.GetName(i));
                            attributeValues.Add(Options.GetValue(i));
                            i++;
                        }
                    }
                    // A stack match replaces cursor tracking, so any open cursor is cleared and
                    // dropped.
                    if (matched && this.cursor != null) {
                        this.cursor.ClearTree();
                        this.cursor = null;
                    }
                }
                // Without a stack match, a filtered path whose current path is not yet in
                // SeenPaths starts a cursor; other filtered elements only save their attributes.
                if (!matched) {
                    string path = ArrayPath.ToString();
                    if (ArrayRenames.ContainsKey(path)) {
                        path = ArrayRenames.Get(path);
                    }
                    if (PathFilter.ContainsKey(path) && !SeenPaths.ContainsKey(CurrentPath.ToString())) {
                        // A positive Names.Top() marks a repeat. The first time a path repeats it
                        // is registered as aggregate with the writer, and the old cursor's output
                        // is kept in pendingValues before its tree is cleared.
                        if (Names.Top() > 0) {
                            if (!aggregatePaths.ContainsKey(path)) {
                                aggregatePaths.Put(path, Writer.GetRootPath());
                                Writer.AddRepeatPath(path);
                                if (this.cursor != null) {
                                    ItemList2<string> values = new ItemList2<string>();
                                    values.Add(this.cursor.ToString());
                                    pendingValues.Put(this.cursor.GetName(), values);
                                    this.cursor.ClearTree();
                                }
                                remainingPaths = null;
                            }
                        }
                        // A fresh cursor is opened for each such element, so at most one cursor is
                        // open at a time.
                        this.cursor = new ElementCursor(path, cursorOption);
                        this.cursor.PushNode(localName);
                        if (RequiresFlush) {
                            attributeNames.Clear();
                            attributeValues.Clear();
                            int count = Options.Size();
                            int i = 0;
                            while (i < count) {
                                this.cursor.AddAttribute(Options.GetName(i), Options.GetValue(i));
                                attributeNames.Add(Options.GetName(i));
                                attributeValues.Add(Options.GetValue(i));
                                i++;
                            }
                        }
                    } else {
                        if (PathFilter.ContainsKey(CurrentPath.ToString())) {
                            if (RequiresFlush) {
                                attributeNames.Clear();
                                attributeValues.Clear();
                                int count = Options.Size();
                                int i = 0;
                                while (i < count) {
                                    attributeNames.Add(Options.GetName(i));
                                    attributeValues.Add(Options.GetValue(i));
                                    i++;
                                }
                            }
                        }
                    }
                }
                // As in BeginElement, all open stack entries take this element's name and
                // attributes.
                if (!elementStack.IsEmpty()) {
                    elementStack.SetAllNames(localName);
                    if (RequiresFlush) {
                        int count = Options.Size();
                        int i = 0;
                        while (i < count) {
                            elementStack.SetAllAttributes(Options.GetName(i), Options.GetValue(i));
                            i++;
                        }
                    }
                }
            }
        }
    }
    /// <summary>
    /// Buffers each record as a PathBuilder tree and writes it in Flush; the per-value hooks of the
    /// base class are no-ops here.
    /// </summary>
    internal class XmlStreamFlatten : XmlStreamFlatten2 {
        /// <summary>
        /// Limit on indexed copies per repeated path: zero disables indexed output, negative means
        /// no limit, and positive N keeps indexes 0 to N-1.
        /// </summary>
        protected internal int Depth;
        private int maxNesting;
        protected internal bool isGrouped;
        /// <summary>
        /// Number of FlushRecords calls to buffer before Flush writes, checked only when
        /// currentNode is the top node.
        /// </summary>
        protected internal int repeatLimit;
        private bool newlineSeparated;
        protected internal PathBuilder currentNode;
        /// <summary>
        /// Paths written as flattened or concatenated columns, with empty placeholder values;
        /// exposed through GetFlattenedMap.
        /// </summary>
        private RenameMap<string, string> flattenedMap;
        protected internal int position;
        /// <summary>
        /// For indexed input inside a record, steps up from the record node to its parent so the
        /// forced flush writes from the top node's children.
        /// </summary>
        public override void Finish() {
            if (base.HasIndexed && Writer.IsInRecord() && this.currentNode.GetParent() != null) {
                this.currentNode = this.currentNode.GetParent();
            }
            Flush(true);
            this.currentNode.ClearAll();
            base.Finish();
        }
        public override RenameMap<string, string> GetAttributeMap() {
            RenameMap<string, string> map = Writer.GetColumnMap();
            return map;
        }
        public override RenameMap<string, string> GetFlattenedMap() {
            RenameMap<string, string> map = flattenedMap;
            return map;
        }
        /// <summary>
        /// Path filters are not supported by this reader; calling ApplyFilter always throws.
        /// </summary>
        public override void ApplyFilter(OrderedMap filter) {
            throw new LogException("XmlStreamFlatten", "ElementMap is not available here.  Please use XmlStream, XmlStreamIndexed or XmlStreamAggregates");
        }
        public override void BeginElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            if (Error != null) {
                return;
            }
            // For indexed input, a "/" child is added as the new current node when a document
            // starts outside any record.
            if (base.HasIndexed && !Writer.IsInRecord() && CurrentPath.Length() == 0) {
                this.currentNode = this.currentNode.AddChild("/", "");
            }
            base.BeginElement(uri, localName, qualifiedName, isEmpty);
            if (Writer.IsInRecord()) {
                try {
                    // An element at the record root's depth opens a new child node that becomes
                    // current; deeper elements are added as paths inside it.
                    if (CurrentPath.Length() == Writer.GetRootPath().Length) {
                        this.currentNode = this.currentNode.AddChild(CurrentPath.ToString(), localName);
                    } else {
                        this.currentNode.AddPath(CurrentPath.ToString(), localName);
                    }
                    if (RequiresFlush) {
                        int count = Options.Size();
                        int i = 0;
                        while (i < count) {
                            this.currentNode.SetAttributes(Options.GetName(i), Options.GetValue(i));
                            i++;
                        }
                    }
                } catch (System.Exception ex) {
                    Error = ex;
                }
            }
        }
        /// <summary>
        /// Text is attached to the current node's path. Closing a record-root element moves back to
        /// the parent node, pairing with the AddChild in BeginElement.
        /// </summary>
        public override void FinishElement(string uri, string localName, string qualifiedName, bool isEmpty) {
            if (Error != null) {
                return;
            }
            try {
                if (Writer.IsInRecord()) {
                    this.currentNode.AddTextValue(CurrentPath.ToString(), base.Buffer.ToString());
                    if (CurrentPath.Length() == Writer.GetRootPath().Length) {
                        this.currentNode = this.currentNode.GetParent();
                    }
                }
                base.FinishElement(uri, localName, qualifiedName, isEmpty);
            } catch (System.Exception ex) {
                Error = ex;
            }
        }
        /// <summary>
        /// Each finished record counts toward repeatLimit; Flush decides whether to write yet.
        /// </summary>
        protected internal override void FlushRecords() {
            position++;
            Flush(false);
        }
        /// <summary>
        /// With repeatLimit 3, the first two calls only count. The third, with currentNode at the
        /// top, writes every buffered child record, resets position to 0 and empties the node.
        /// force skips both checks.
        /// </summary>
        protected internal virtual void Flush(bool force) {
            if (force || (position >= repeatLimit && this.currentNode.GetParent() == null)) {
                position = 0;
                ItemList2<PathBuilder> children = this.currentNode.GetChildren();
                int i = 0;
                while (i < children.Size()) {
                    WriteNode(children.Get(i));
                    i++;
                }
                this.currentNode.Reset();
            }
        }
        /// <summary>
        /// Writes one record per node: its attributes, then each path node, then the accumulated
        /// concatenated values, then child nodes as nested records before EndRecord.
        /// </summary>
        protected internal virtual void WriteNode(PathBuilder node) {
            Writer.BeginRecord(node.GetName());
            RenameMap<string, int> indexMap = node.GetIndexMap();
            RenameMap<string, int> counters = new RenameMap<string, int>();
            RenameMap<string, CharBuffer> values = new RenameMap<string, CharBuffer>();
            // Attributes of the node's root element are emitted under the record name.
            EmitAttributes(node.GetName(), node.GetRootNode());
            int i = 0;
            while (i < node.GetNodeCount()) {
                VisitNode(node.GetNode(i), indexMap, counters, values, 0);
                i++;
            }
            // Concatenated values are emitted only after all path nodes are visited, so each holds
            // text from every occurrence.
            if (values.Size() > 0) {
                KeyIterator keys = values.GetKeys();
                while (keys.HasNext()) {
                    string key = (string)keys.Next();
                    Emit(key, values.Get(key).ToString());
                }
            }
            ItemList2<PathBuilder> children = node.GetChildren();
            i = 0;
            while (i < children.Size()) {
                WriteNode(children.Get(i));
                i++;
            }
            Writer.EndRecord();
            base.FlushRecords();
        }
        /// <summary>
        /// Every top-level path node starts at nesting level 0 under its own name.
        /// </summary>
        private void VisitNode(PathNode node, RenameMap<string, int> indexMap, RenameMap<string, int> counters, RenameMap<string, CharBuffer> values, int level) {
            VisitField(node.GetName(), node, indexMap, counters, values, level);
        }
        /// <summary>
        /// The node's state in indexMap picks the output form; a name missing from the map gives
        /// -1.
        /// </summary>
        protected internal virtual void VisitField(string path, PathNode node, RenameMap<string, int> indexMap, RenameMap<string, int> counters, RenameMap<string, CharBuffer> values, int level) {
            int state = indexMap.ContainsKey(node.GetName()) ? indexMap.Get(node.GetName()) : -1;
            // An unset path is written as a plain column: its first text plus any attributes.
            if (state == PathBuilder.Unset) {
                Emit(path, node.GetFirstText());
                EmitAttributes(path, node);
            } else if (state == PathBuilder.Pending) {
                if (isGrouped) {
                    EmitAttributes(path, node);
                    ItemList2<PathNode> children = node.GetChildNodes();
                    foreach (PathNode child in children) {
                        VisitField(path + "/" + child.GetLocalName(), child, indexMap, counters, values, level);
                    }
                } else {
                    flattenedMap.Put(path, "");
                    Emit(path, node.GetFirstText());
                }
            } else if (state == PathBuilder.Closed) {
                flattenedMap.Put(path, "");
                if (!values.ContainsKey(path)) {
                    values.Put(path, new CharBuffer());
                }
                CharBuffer text = values.Get(path);
                if (newlineSeparated && text.Length() > 0) {
                    text.Append("\r\n");
                }
                text.Append(node.GetFirstText());
                // Indexed copies are written only while level is below maxNesting; grouped
                // recursion raises the level by one.
                if (HasDepth()) {
                    if (level < this.maxNesting) {
                        int index = 0;
                        if (!counters.ContainsKey(path)) {
                            counters.Put(path, index);
                        } else {
                            index = counters.Get(path) + 1;
                            counters.Put(path, index);
                        }
                        if (Depth < 0 || index < Depth) {
                            path += "[" + index + "]";
                            ItemList2<PathNode> children = node.GetChildNodes();
                            // A leaf is emitted with its first text value; a parent is flattened
                            // when not grouped, or recursed into with the indexed path as prefix.
                            if (children.Size() == 0) {
                                Emit(path, node.GetTextValues().ItemAt(0));
                                EmitAttributes(path, node);
                            } else if (!isGrouped) {
                                flattenedMap.Put(path, "");
                                Emit(path, node.GetFirstText());
                            } else {
                                EmitAttributes(path, node);
                                foreach (PathNode child in children) {
                                    VisitField(path + "/" + child.GetLocalName(), child, indexMap, counters, values, level + 1);
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// These value hooks have empty bodies, so values are not written as they arrive; all
        /// output goes through Emit during WriteNode.
        /// </summary>
        protected internal override void FlushPendingValues() {
        }
        protected internal override void WriteElementValue(string value) {
        }
        protected internal override void AddPathValue(string path, string name, string value, bool isAttribute) {
        }
        protected internal virtual void WriteBlankValue(string path, string value) {
        }
        /// <summary>
        /// Sets one column value on the current record; subclasses may override to change how
        /// values are written.
        /// </summary>
        protected internal virtual void Emit(string path, string value) {
            Writer.SetValue(path, value);
        }
        /// <summary>
        /// Writes each attribute as "path@name" with its value, and only when RequiresFlush is set.
        /// </summary>
        protected internal void EmitAttributes(string path, PathNode node) {
            if (!RequiresFlush) {
                return;
            }
            int count = node.GetAttributeNames().ItemCount();
            int i = 0;
            while (i < count) {
                Emit(path + "@" + node.GetAttributeNames().ItemAt(i), node.GetAttributeValues().ItemAt(i));
                i++;
            }
        }
        /// <summary>
        /// True for any nonzero Depth, negative included, which enables indexed output.
        /// </summary>
        private bool HasDepth() {
            bool result = Depth != 0;
            return result;
        }
    }
}
