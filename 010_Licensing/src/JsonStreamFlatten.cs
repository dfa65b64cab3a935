/*
 * Flattens JSON into path-named columns without a key map, so SetKeyMap refuses one. Reset tracks
 * opening tokens: it opens capture scopes in pathState for complex values below the output path.
 * It also builds an element path in arrayBuffer, whose segments are pushed and popped through
 * indexStack. AppendLine turns closed scopes into columns, emits array items under indexed names
 * limited by depthLimit, and pops the element path for named tokens. AppendText collects raw text
 * while a scope is open. Scope text and array items go through EmitValue, while plain root-scope
 * values are added by WriteElement directly.
 */
using System;

namespace Licensing {
    class JsonStreamFlatten : JsonStream2 {
        /// <summary>
        /// Zero disables array element paths, a negative value allows any index, and a positive
        /// value accepts only indices below it.
        /// </summary>
        protected internal int depthLimit;
        protected internal bool isFlattened;
        protected internal JsonWriter pathState;
        /// <summary>
        /// Raw text captured while a pathState scope is open; emptied after each AppendLine.
        /// </summary>
        protected internal CharBuffer output;
        /// <summary>
        /// Element path being built for array contents; its length before each push is stored in
        /// indexStack so PopArrayPath can truncate back to it.
        /// </summary>
        protected internal CharBuffer arrayBuffer;
        private int[] indexStack;
        /// <summary>
        /// Top used slot in indexStack; -1 means no segment is stored.
        /// </summary>
        private int indexDepth;

        public override RenameMap<string, string> GetFlattenedValues() {
            RenameMap<string, string> values = this.OutputBuilder.GetHeaders();
            return values;
        }

        public override void SetKeyMap(OrderedMap map) {
            // Key maps are rejected here; the message names the classes that accept one.
            throw new LogException("JsonStreamFlatten","ElementMap is not available here.  Please use JsonStream, JsonStreamIndexed or JsonStreamAggregates");
        }

       
        public override void AppendText(string text) {
            base.AppendText(text);

            try {
                if (!this.pathState.IsRoot()) {
                    this.output.Append(text);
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

            // Disqualified for output 
            if (!this.OutputBuilder.HasCurrentPath()) {
                return;
            };

            // Don't aim '[' at the end of the output path
            if (this.HasNameMap && this.arrayStarted && this.OutputBuilder.HasCurrentPath() && (this.PathBuffer.Length() ==
                        this.OutputBuilder.GetCurrentPathName().Length)) {
                // Returns when an array starts exactly at the output path and a name map is
                // present.
                return;
            }
            try {
                if (this.pathState.IsRoot()) {

                    //Skip root array when flattening is optimized
                    if (this.objectStarted && !this.isFlattened) {

                        // Unless isFlattened is set, an object deeper than the output path opens a
                        // scope.
                        if (this.PathBuffer.Length() > this.OutputBuilder.GetCurrentPathName().Length) {
                            this.pathState.PushScope(this.PathBuffer.ToString());
                        }

                    } else if (this.arrayStarted) {
                        //Add most recent array to the stack unless at a root array

                        if (this.PathBuffer.Length() > this.OutputBuilder.GetCurrentPathName().Length) {
                            // An array below the output path opens a scope, and may also start or
                            // extend the element path.
                            this.pathState.PushScope(this.PathBuffer.ToString());

                            // When depth is allowed, an existing element path gets only "/" plus
                            // the parent token, while an empty one starts with the whole
                            // PathBuffer.
                            if (this.HasDepth()) {
                                if (this.arrayBuffer.Length() > 0) {
                                    //Activate array element path
                                    this.PushArrayPath("/" + this.PathStack.TokenAt(this.PathStack.Size() - 2));
                                } else {
                                    //Push the array on the stack
                                    this.PushArrayPath(this.PathBuffer.ToString());
                                }
                            }
                        }
                    }
                } else {

                    // Inside a scope, the element path grows only once it exists.
                    if (this.arrayBuffer.Length() > 0) {
                        //Activate complex type element path, if defined
                        if (this.arrayStarted || this.objectStarted) {

                            //Move to first array which has element path defined
                            int depth = this.PathStack.Size() - 2;
                            while (JsonUtilities.IsInsideArray(this.PathStack, depth)) {
                                depth--;
                            }
                            if (this.IsWithinDepth(this.PathStack.IndexAt(depth))) {
                                if (this.PathStack.TokenAt(depth).Equals("[")) {
                                    // An array level adds its index, so index 1 adds "[1]"; any
                                    // other level adds an empty segment so PopArrayPath still has
                                    // a matching mark.
                                    this.PushArrayPath("[" + this.PathStack.IndexAt(depth) + "]");
                                } else {
                                    this.PushArrayPath("");
                                }

                                // A scope for the element path is pushed only while fewer than two
                                // scopes are open.
                                if ((2 > this.pathState.CountScopes())) {
                                    if (this.objectStarted && !this.isFlattened) {
                                        this.pathState.PushScope(this.arrayBuffer.ToString());
                                    } else if (this.arrayStarted && this.HasDepth()) {
                                        this.pathState.PushScope(this.arrayBuffer.ToString());
                                    }
                                };

                            } else {
                                // Out of range, the element path and all its marks are dropped.
                                this.indexDepth = -1;
                                this.arrayBuffer.SetLength(0);
                            }
                        } else {
                            // A named token adds "/name", which is popped again when AppendLine
                            // receives that non-empty name.
                            this.PushArrayPath("/" + name);
                        }
                    }
                }
                //Make the stack aim at the path buffer
                if (!this.pathState.IsRoot()) {
                    // The open scope receives the token below the top of PathStack: AppendAll for
                    // '[' and WriteAllNames for '{'.
                    if (this.arrayStarted) {
                        this.pathState.AppendAll(this.PathStack.TokenAt(this.PathStack.Size() - 2)); //'['
                    } else if (this.objectStarted) {
                        this.pathState.WriteAllNames(this.PathStack.TokenAt(this.PathStack.Size() - 2)); //'{'
                    }
                }
            } catch (Exception ex) {
                base.ParseError = ex;
            }
        }

        public override void AppendLine(string name) {
            try {

                bool isEmpty = ExpressionUtil.IsEmpty(name);
                if (!this.pathState.IsRoot()) {
                    // Closing an array closes the inner scopes; if CurrentIsFirst then reports
                    // true, the scope text is emitted under the scope name and the scope is
                    // popped.
                    if (name.Equals("]")) {
                        //Passed complex type family - rewind
                        this.pathState.CloseScopes();
                        if (this.pathState.CurrentIsFirst()) {
                            this.EmitValue(this.pathState.CurrentName(), this.pathState.CurrentText());
                            this.pathState.PopScope();
                            this.pendingElement = false;
                        }
                    } else if (name.Equals("}")) {
                        this.pathState.FlushAll();
                        if (this.pathState.CurrentIsFirst()) {
                            this.EmitValue(this.pathState.CurrentName(), this.pathState.CurrentText());
                            this.pathState.PopScope();
                        }
                    } else {


                        if (isEmpty || (this.PathStack.State() != 0 && this.PathStack.State() != 1)) {
                            // With fewer than two scopes and an element path present, an array
                            // item is emitted as that path plus its index when depthLimit allows
                            // it; "/a/b" with index 0 gives "/a/b[0]". A named value uses the path
                            // alone, and IsNullValue gives null.
                            if (this.pathState.CountScopes() < 2 && this.arrayBuffer.Length() > 0) {

                                if (isEmpty) {
                                    int index = this.PathStack.IndexAt(this.PathStack.Size() - 1);
                                    if (this.IsWithinDepth(index)) {
                                        this.EmitValue(this.arrayBuffer.ToString() + "[" + index + "]", this.IsNullValue ? null : this.ValueBuffer.ToString());
                                    }
                                } else {
                                    this.EmitValue(this.arrayBuffer.ToString(), this.IsNullValue ? null : this.ValueBuffer.ToString());
                                }

                            }
                            // The value is also added to the scope text unless CurrentIsFirst
                            // reports true.
                            if (!this.pathState.CurrentIsFirst()) {
                                this.pathState.AddAllPairs(name, this.output.ToString());
                            }
                        }
                    }
                } else {
                    // At root scope, an unnamed item whose path equals the output path is an
                    // element of the grid array and is emitted as PathBuffer plus its index.
                    if (isEmpty && (this.PathBuffer.Length() == this.OutputBuilder.GetCurrentPathName().Length)) {
                        //Element is in grid

                        int index = this.PathStack.IndexAt(this.PathStack.Size() - 1);
                        if (this.IsWithinDepth(index)) {
                            this.EmitValue(this.PathBuffer.ToString() + "[" + index + "]", this.IsNullValue ? null :
                                    this.ValueBuffer.ToString());
                        }
                    }
                }
                // Every non-empty name, closing brackets included, removes the last element path
                // segment; PopArrayPath ignores the call when no segment is stored.
                if (!isEmpty) {
                    this.PopArrayPath();
                }

                base.AppendLine(name);
            } catch (Exception e) {
                base.ParseError = e;
            } finally {
                this.output.SetLength(0);
            }
        }

        protected internal override void WriteElement(string name) {
            // Only plain values outside any capture scope become columns here, named by the full
            // path; values inside a scope are written when the scope closes.
            if (this.OutputBuilder.HasCurrentPath() && this.pathState.IsRoot()) {
                this.OutputBuilder.AddColumn(this.PathBuffer.ToString(), this.IsNullValue ? null : this.ValueBuffer.ToString());
            }
        }


        /// <summary>
        /// Single emission point for scope text and array items, which subclasses can override.
        /// </summary>
        protected internal virtual void EmitValue(string path, string value) {
            this.OutputBuilder.AddColumn(path, value);
        }

        private bool HasDepth() {
            return !(this.depthLimit == 0);
        }

        /// <summary>
        /// With depthLimit 3, indices 0 to 2 pass and 3 fails; any negative limit lets every index
        /// pass.
        /// </summary>
        private bool IsWithinDepth(int index) {
            return this.depthLimit < 0 || index < this.depthLimit;
        }

        private void PushArrayPath(string segment) {
            this.indexDepth += 1;
            // Array.Resize also creates the array when it is null; the new length is twice the
            // slot count needed, so slot 3 gives length 8.
            if (this.indexStack == null || this.indexDepth >= this.indexStack.Length) {
                Array.Resize(ref this.indexStack, (this.indexDepth + 1) * 2);
            }
            this.indexStack[this.indexDepth] = this.arrayBuffer.Length();
            this.arrayBuffer.Append(segment);
        }

        private void PopArrayPath() {
            if (this.indexDepth < 0) {
                return;
            }
            this.arrayBuffer.SetLength(this.indexStack[this.indexDepth]);
            this.indexDepth--;

        }
    }
}
