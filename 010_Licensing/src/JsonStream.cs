/*
 * Flattens a JSON token stream into output columns while following a key map. A mapped path, a
 * mapped wildcard child of a parent, or a mapped indexed key opens a capture scope in scopeWriter.
 * Raw text inside that scope collects in valueText, and a closing bracket turns the captured
 * fragment into one formatted column. Reset handles opening tokens, AppendText collects text,
 * AppendLine handles closing tokens and values, and WriteElement writes indexed mapped values or
 * counts down mapped paths not yet seen. Once ParseError holds an exception, the three stream
 * callbacks return without doing anything.
 */
using System;

namespace Licensing {
    class JsonStream : JsonStreamFlatten2 {

        /// <summary>
        /// True while mapped paths still need tracking; set by SetKeyMap and cleared in
        /// WriteElement once every mapped path has been written.
        /// </summary>
        private bool trackDescendants;
        /// <summary>
        /// Mapped paths not yet written, keyed by path with empty values; becomes null once a
        /// mapped ancestor or wildcard parent scope opens, or once every entry is removed.
        /// </summary>
        private OrderedMap pendingDescendants;
        private JsonWriter scopeWriter;
        /// <summary>
        /// Raw text of the current value inside a capture scope; emptied after each AppendLine.
        /// </summary>
        private CharBuffer valueText;
        /// <summary>
        /// Within this class it is set only in AppendLine and cleared in that method's finally
        /// block, so WriteElement can see it true only during the base.AppendLine call.
        /// </summary>
        internal bool pendingKey;

        public override void SetKeyMap(OrderedMap map) {
            base.SetKeyMap(map);
            // Each NameMap key is copied into pendingDescendants so WriteElement can remove it
            // when that path is written; without a value map, tracking is switched off.
            if (HasValueMap) {
                this.pendingDescendants = new OrderedMap(this.NameMap.Size());

                KeyIterator keys = this.NameMap.Keys();
                while (keys.HasNext()) {
                    this.pendingDescendants.Put(keys.Next(), "");
                }
                this.trackDescendants = true;

            } else {
                this.trackDescendants = false;

            }
        }


        public override void AppendText(string text) {
            if (base.ParseError != null) {
                return;
            }
            base.AppendText(text);

            try {

                // Text is kept only while a capture scope is open; at the root, only the base
                // class handles it.
                if (!this.scopeWriter.IsRoot()) {
                    this.valueText.Append(text);
                }
            } catch (Exception ex) {
                base.ParseError = ex;
            }
        }

        public override void Reset(string name) {

            if (base.ParseError != null) {
                return;
            }
            base.Reset(name);
            // Nothing is captured outside the current output path.
            if (!this.OutputBuilder.HasCurrentPath()) {
                return;
            }

            // Don't accept '[' at the end of the output path unless inside an array
            if (arrayStarted && (this.PathBuffer.Length() == this.OutputBuilder.GetCurrentPathName().Length) &&
                 !JsonUtilities.IsInsideArray(this.PathStack, this.PathStack.Size() - 1)) {
                return;
            }
            try {
                // Scope handling runs only while descendants are tracked; once WriteElement ends
                // tracking, Reset does only the base work.
                if (this.trackDescendants) {

                    if (arrayStarted || objectStarted) {

                        string path = this.PathBuffer.ToString();

                        // A scope is pushed only when none is open or the open one is not already
                        // under this path, so nested starts do not stack duplicates; with open
                        // scope "/a/b" and path "/a", StartsWith is true and nothing is pushed.
                        if (this.NameMap.ContainsKey(path)) {
                            //Ancestor has column mapping - up to date
                            if (this.scopeWriter.IsRoot() || !this.scopeWriter.CurrentName().StartsWith(path)) {
                                this.scopeWriter.PushScope(path);
                                this.pendingDescendants = null;
                            }
                        } else if (this.scopeWriter.IsRoot() && (objectStarted || JsonUtilities.IsInsideArray(this.PathStack, this.PathStack.Size() - 1)) && this.NameMap.ContainsKey(path + "/" + JsonUtilities.WildcardToken)) {
                            // This branch runs only when no scope is open and the parent's
                            // wildcard key is mapped; that wildcard key becomes the new scope.
                            string str = path + "/" + JsonUtilities.WildcardToken;

                            //Parent has column mapping - up to date
                            this.scopeWriter.PushScope(str);
                            this.pendingDescendants = null;

                        }

                        // Keys carrying an inner array index are checked separately, and their
                        // scope is pushed unless the open scope has exactly that name.
                        if (this.HasInnerArrayIndex) {
                            string key = this.KeyBuffer.ToString();

                            if (this.NameMap.ContainsKey(key)) {
                                //Current has column mapping - up to date
                                if (this.scopeWriter.IsRoot() || !this.scopeWriter.CurrentName().Equals(key)) {
                                    this.scopeWriter.PushScope(key);
                                    this.pendingDescendants = null;
                                }

                            } 
                        }
                    }

                    //Make stack aim at the path buffer
                    if (!this.scopeWriter.IsRoot()) {
                        // The open scope receives the token just below the top of PathStack:
                        // through AppendAll for an array start and through WriteAllNames for an
                        // object start.
                        if (arrayStarted) {
                            // '[' 
                            this.scopeWriter.AppendAll(PathStack.TokenAt(PathStack.Size() - 2));
                        } else if (objectStarted) {
                            // '{' 
                            this.scopeWriter.WriteAllNames(PathStack.TokenAt(PathStack.Size() - 2));
                        }
                    }
                }

            } catch (Exception ex) {
                base.ParseError = ex;
            }
        }


        public override void AppendLine(string name) {
            if (base.ParseError != null) {
                return;
            }
            try {

                if (!this.scopeWriter.IsRoot()) {
                    // A closing array bracket closes the inner scopes; if CurrentIsFirst then
                    // reports true, the scope text becomes a column formatted by its NameMap entry
                    // and the scope is popped.
                    if (name.Equals("]")) {
                        //Passed family - rewind
                        this.scopeWriter.CloseScopes();
                        if (this.scopeWriter.CurrentIsFirst()) {
                            this.OutputBuilder.AddColumnWithFormat(this.scopeWriter.CurrentName(), (string)
                                    this.NameMap.Get(this.scopeWriter.CurrentName()), this.scopeWriter.CurrentText());
                            this.scopeWriter.PopScope();
                            this.pendingElement = false;
                        }
                    } else if (name.Equals("}")) {
                        // A closing object brace flushes the scopes and, under the same
                        // CurrentIsFirst condition, writes and pops the scope.
                        this.scopeWriter.FlushAll();
                        if (this.scopeWriter.CurrentIsFirst()) {
                            this.OutputBuilder.AddColumnWithFormat(this.scopeWriter.CurrentName(), (string)
                                    this.NameMap.Get(this.scopeWriter.CurrentName()), this.scopeWriter.CurrentText());
                            this.scopeWriter.PopScope();
                        }
                    } else {
                        // A value, meaning an empty name or a PathStack state other than 0 or 1,
                        // is added to the scope as a name/text pair, and pendingKey marks it for
                        // WriteElement during base.AppendLine.
                        if (ExpressionUtil.IsEmpty(name) || (this.PathStack.State() != 0 && this.PathStack.State() != 1)) {
                            if (!this.scopeWriter.CurrentIsFirst()) {
                                this.scopeWriter.AddAllPairs(name, this.valueText.ToString());
                                this.pendingKey = true;
                            }
                        }

                    }
                }

                base.AppendLine(name);

            } catch (Exception e) {
                base.ParseError = e;
            } finally {
                // Cleared even on error so the next value starts empty and pendingKey does not
                // outlive this call.
                this.valueText.SetLength(0);
                this.pendingKey = false;
            }

        }

        protected internal override void WriteElement(string name) {
            // Captured array items skip base.WriteElement; only a mapped key with its last array
            // index is written, for example KeyBuffer "/a/b" with index 2 gives "/a/b[2]", and the
            // value is null when IsNullValue is set.
            if (pendingKey && ExpressionUtil.IsEmpty(name)) {
                if (this.EndsWithArrayIndex) {
                    int last = this.PathStack.Size() - 1;
                    string key = KeyBuffer + "[" + this.PathStack.IndexAt(last) + "]";
                    if (this.NameMap.ContainsKey(key)) {
                        this.OutputBuilder.AddColumnWithFormat(key, (string)this.NameMap.Get(key), this.IsNullValue ? null : this.ValueBuffer.ToString());

                    }
                }
                return;
            }


            // Each written path and its indexed key are removed from pendingDescendants; when none
            // remain, tracking ends and Reset stops opening scopes.
            if (this.trackDescendants && this.pendingDescendants != null) {
                //Pop back descendants
                string path = this.PathBuffer.ToString();
                if (this.pendingDescendants.ContainsKey(path)) {
                    this.pendingDescendants.Remove(path);
                }
                if (this.HasInnerArrayIndex) {
                    string key = this.KeyBuffer.ToString();
                    if (this.pendingDescendants.ContainsKey(key)) {
                        this.pendingDescendants.Remove(key);
                    }
                }
                if (this.pendingDescendants.Size() == 0) {
                    //All descendants popped - stop caring what the objects are
                    this.pendingDescendants = null;
                    this.trackDescendants = false;
                }
            }
            base.WriteElement(name);
        }

    }
}
