/*
 * Turns JSON parser callbacks into table rows. PathStack, a JsonWriter created with this object as
 * its argument, is configured in ConfigureParser. Reset handles '{', '[' or a name token by
 * pushing a path segment or entering a configured output path. AppendText gathers value text, and
 * AppendLine writes the value as a column and pops the path. The current path lives in PathBuffer,
 * with segment start offsets in pathOffsets. OutputBuilder collects rows, and this class's
 * ThrowIfError hands them to EventQueue or Sink. Initialize must run first. Callback errors are
 * stored in ParseError, and FinishParsing rethrows them.
 */
using System;

namespace Licensing
{
	internal class JsonStream2 : JsonUtilities, IStringSink {
		protected internal OrderedMap NameMap;
		protected internal bool FlattenRepeats;
		protected internal ObjectList PlainPaths;
		protected internal ObjectList WildcardPaths;
		protected internal OrderedMap NameElementMap;
		private bool repeatPaths;
		protected internal int InputFormatCode;
		protected internal bool RawText;
		private IDiffApplier diffApplier;
		protected internal TableRowWriter OutputBuilder;
		protected internal CharBuffer ValueBuffer;
		protected internal bool IsNullValue;
		protected internal CharBuffer PathBuffer;
		private int[] pathOffsets;
		private int pathDepth;
		protected internal bool HasValueMap;
		protected internal bool HasNameMap;
		protected internal bool UseWildcardPath;
		protected internal OrderedMap ResolvedPathCache;
		private bool hasNameElements;
		protected internal string WildcardPath;
		protected internal bool pendingElement;
		protected internal IVariableScope EventQueue;
		protected internal JsonWriter PathStack;
		protected internal RecordListener Sink;
		protected internal bool objectStarted;
		protected internal bool arrayStarted;

		public virtual void Initialize(ColumnList<string> paths) {
			this.PathStack	= new JsonWriter(this);
			this.ConfigureParser();

			// With paths.K() of zero, "/json" is the only plain path.
			if ( paths.K() == 0 ) {
				this.PlainPaths.Add("/json");
			}
			else {
				using ( NameEnumerator<string> str	= paths.M() ) {
					while ( str.MoveNext() ) {
						string path	= str.get_Current();
						string pt	= JsonUtilities.NormalizePath(path);
						// A normalized path containing the wildcard token after its first
						// character becomes a wildcard path; any other path becomes a plain path.
						if ( pt.IndexOf(JsonUtilities.WildcardToken) > 0 ) {
							this.WildcardPaths.Add(pt);
						}
						else {
							this.PlainPaths.Add(pt);
						}
					}
				}
			}
			this.OutputBuilder.ResetWriter();
			this.HasValueMap	= this.NameMap != null && this.NameMap.M() > 0;
			// HasNameMap reflects whether wildcard paths exist, not whether a name map was given.
			this.HasNameMap	= this.WildcardPaths != null && this.WildcardPaths.M() > 0;
		}
		/// <summary>
		/// The option strings are sent after e(false). Charset and InputFormatCode are read here,
		/// so they must be set before Initialize.
		/// </summary>
		private void ConfigureParser() {
			this.PathStack.e(false);
			this.PathStack.Q("CacheContent=False");
			this.PathStack.Q("TrackNameStackIndexes=True");
			this.PathStack.Q("FireEndElementBeforeStackUpdate=True");
			this.PathStack.Q("Charset="+this.Charset);
			this.PathStack.Q("InputFormat="+this.InputFormatCode);
			this.PathStack.Q("FireEventsOnBrackets=True");
		}
		public virtual void FinishParsing() {
			this.OutputBuilder.ResetWriter();
			// Calls the base ThrowIfError, which rethrows a stored ParseError; this class's own
			// ThrowIfError only drains rows.
			base.ThrowIfError();
		}
		public virtual RenameMap<string, string> GetFlattenedValues() {
			throw new LogException("JsonStream", "Use JsonStreamFlatten for flattening functionality.");
		}
		/// <summary>
		/// Keys are normalized, and values lowercased when LowercaseKeys is set. HasValueMap
		/// follows the map passed in, so a null map leaves it false while NameMap becomes an empty
		/// OrderedMap.
		/// </summary>
		public virtual void SetKeyMap(OrderedMap map) {
			this.NameMap	= this.TransformKeys(map, this.LowercaseKeys);
			this.HasValueMap	= map != null && map.M() > 0;
		}
		public virtual void WriteRaw(string text) {
			this.OutputBuilder.SetColumnSeparator(text);
		}
		public virtual void SetNameElements(OrderedMap map) {
			this.NameElementMap	= this.TransformKeys(map, this.LowercaseKeys);
			this.hasNameElements = map != null && map.M() > 0;
		}

		public virtual void AppendText(string text) {
			// Every callback returns at once after a stored error, and exceptions are caught into
			// ParseError rather than thrown back through the parser.
			if ( this.ParseError != null )
				return;

			try {
				// When PathStack.b() equals 5, no text is buffered and IsNullValue is set.
				// Otherwise text goes into ValueBuffer unchanged when RawText is set, and through
				// qu when it is not.
				if ( this.PathStack.b() == 5 ) {
					this.IsNullValue = true;
				}
				else {
					this.ValueBuffer.cw(this.RawText ? text : ExpressionUtil.qu(text, true));
					this.IsNullValue	= false;
				}
				this.pendingElement	= false;
			} catch ( System.Exception e ) {
				this.ParseError	= e;
			}
		}
		public virtual void Reset(string token) {
			if ( this.ParseError != null )
				return;

			this.pendingElement		= false;
			try {
				// pathOffsets is doubled before a push could run past its last slot.
				if ( this.pathDepth == this.pathOffsets.Length-1 )
					this.GrowPathOffsets();
				if ( this.UseWildcardPath )
					this.WildcardPath	= this.PathBuffer.ToString() + "/*";

				this.objectStarted			= false;
				this.arrayStarted		= false;
				if ( token.Equals("{") ) {
					this.objectStarted	= true;
				}
				else if ( token.Equals("[") ) {
					this.arrayStarted	= true;
					this.pendingElement		= true;
				}
				else {
					this.PushPath("/"+token);
				}

				if ( this.objectStarted || this.arrayStarted ) {
					string pathString	= this.PathBuffer.ToString();
					string pn			= this.HasNameMap ? this.FindWildcardPath(pathString) : null;
					// Wildcard patterns are tried only when wildcard paths exist; otherwise the
					// path must equal a plain path exactly.
					if ( this.HasNameMap && !ExpressionUtil.qV(pn) ) {
						// Entering is skipped when the current output path already equals the
						// matched pattern.
						if ( !this.OutputBuilder.GetCurrentPathName().Equals(pn) ) {
							// With no current path, ready rows are drained first through this
							// class's ThrowIfError.
							if ( !this.OutputBuilder.HasCurrentPath() ) {
								this.ThrowIfError();
							}
							// When repeatPaths is set, entering also adds a _repeatpath column
							// that holds the pattern.
							if ( !this.repeatPaths || this.OutputBuilder.GetCurrentPathName().Equals(pn) ) {
								this.OutputBuilder.EnterPath(pn);
							}
							else {
								this.OutputBuilder.EnterPath(pn);
								this.OutputBuilder.AddColumnWithFormat(pn+"[_repeatpath]", "_repeatpath", pn);
							}
							// PathBuffer is replaced by the pattern itself, and pathOffsets is
							// rebuilt from its slashes so later PopPath calls cut back pattern
							// segments. For "/json/items/%", the slashes at 0, 5 and 11 give
							// pathDepth 2 with those three offsets.
							this.PathBuffer.l(0);
							this.PathBuffer.cw(pn);

							int nextIndex	= -1;
							this.pathDepth			= -1;
							do {
								nextIndex++;
								nextIndex		= pn.IndexOf('/', nextIndex);
								if ( nextIndex >= 0 ) {
									this.pathDepth++;
									this.pathOffsets[this.pathDepth]	= nextIndex;
								}
							} while ( nextIndex >= 0 );

							if ( this.hasNameElements && this.NameElementMap.ContainsKey(pn) ) {
								// The name-element column takes its value from PathStack.J at
								// s()-2.
								this.OutputBuilder.AddColumnWithFormat(pn+"[nameElement]", (string)this.NameElementMap.q(pn), this.PathStack.J(this.PathStack.s()-2));
							}
						}
					}
					else if ( this.PlainPaths.Contains(pathString) ) {
						if ( !this.OutputBuilder.HasCurrentPath() ) {
							this.ThrowIfError();
						}
						if ( !this.repeatPaths || this.OutputBuilder.GetCurrentPathName().Equals(pathString) ) {
							this.OutputBuilder.EnterPath(pathString);
						}
						else {
							this.OutputBuilder.EnterPath(pathString);
							this.OutputBuilder.AddColumnWithFormat(pathString+"[_repeatpath]", "_repeatpath", pathString);
						}

						if ( this.hasNameElements && this.NameElementMap.ContainsKey(pathString) ) {
							// For a plain path, the name-element column takes its value from the
							// current token.
							this.OutputBuilder.AddColumnWithFormat(pathString, (string)this.NameElementMap.q(pathString), token);
						}
					}
				}

				// UpdateMatched sees the path after this token's changes, and IsNullValue is reset
				// to true for the next value.
				if ( this.diffApplier != null )
					this.diffApplier.UpdateMatched(this.PathBuffer);
				this.IsNullValue	= true;
			} catch ( System.Exception e ) {
				this.ParseError	= e;
			}

		}
		public virtual void AppendLine(string token) {
			if ( this.ParseError != null )
				return;

			// Diff rules are applied first, while the path and value are still in place.
			if ( this.diffApplier != null )
				this.diffApplier.ApplyRules(this.PathBuffer, this.ValueBuffer);

			bool naEvent	= false;
			int stackIndex	= this.PathStack.s()-1;
			// A closing bracket, or a stack index of zero, ends a container. A pending element
			// from '[' is written with an empty name if the path is the current output path and
			// not directly inside an array. The output path is left when it matches. At index
			// zero, any remaining path is left, rows are drained and the path is popped.
			if ( token.Equals("}") || token.Equals("]") || stackIndex == 0 ) {
				if ( this.pendingElement ) {
					if ( this.PathBuffer.ToString().Equals(this.OutputBuilder.GetCurrentPathName()) && !JsonUtilities.IsInsideArray(this.PathStack, stackIndex) ) {
						try {
							this.WriteElement("");
						} catch ( System.Exception e ) {
							this.ParseError	= e;
						}
					}
					this.pendingElement	= false;
				}

				if ( this.OutputBuilder.HasCurrentPath() ) {
					if ( this.PathBuffer.ToString().Equals(this.OutputBuilder.GetCurrentPathName()) && ( token.Equals("}") || !JsonUtilities.IsNestedInArray(this.PathStack, stackIndex) ) ) {
						try {
							this.OutputBuilder.LeavePath();
						} catch ( System.Exception e ) {
							this.ParseError	= e;
						}
					}
				}

				if ( stackIndex == 0 ) {
					try {
						if ( this.OutputBuilder.HasCurrentPath() ) {
							this.OutputBuilder.LeavePath();
						}
						this.ThrowIfError();
						this.PopPath();
					} catch ( System.Exception e ) {
						this.ParseError	= e;
					}
				}
			}
			else {
				// naEvent marks a token for which qV holds.
				if ( ExpressionUtil.qV(token) ) {
					naEvent	= true;
				}
				// A named token with PathStack.b() of 0 or 1 only pops its segment and writes no
				// column.
				if ( !naEvent && ( this.PathStack.b() == 1 || this.PathStack.b() == 0 ) ) {
					this.PopPath();
				}
				else {

					// For a nameless event outside an array, whose path length equals the current
					// output path name, the path is entered again. It is left first when
					// PathStack.f(stackIndex) is above zero.
					if ( naEvent && this.PathBuffer.b() == this.OutputBuilder.GetCurrentPathName().Length && !JsonUtilities.IsInsideArray(this.PathStack, stackIndex) ) {
						if ( this.PathStack.f(stackIndex) > 0 ) {
							this.OutputBuilder.LeavePath();
						}
						this.OutputBuilder.EnterPath(this.PathBuffer.ToString());
					}

					try {
						this.WriteElement(token);
					} catch ( System.Exception e ) {
						this.ParseError	= e;
					}
					// The value state is reset for the next token even when writing failed.
					this.ValueBuffer.l(0);
					this.IsNullValue	= true;

					// A nameless event whose stack entry is '[' keeps its segment; every other
					// event pops it.
					if ( !( naEvent && this.PathStack.J(stackIndex).Equals("[") ) ) {
						this.PopPath();
					}
				}
			}
		}
		public void InsertText(int index, string text) {}
		public void OnRawName(string text) {}
		public void OnRawValue(string text) {}
		protected internal virtual void WriteElement(string name) {
			this.WriteElementValue(name, false);
		}
		/// <summary>
		/// Three cases are tried, and the first match wins. First, a NameMap key equal to the path
		/// writes a mapped column. Second, a current path ending in "/%" with a name-element entry
		/// enters the wildcard path if one is configured, writes the name and any mapped value,
		/// then leaves again. Third, with FlattenRepeats and a current path, the raw path becomes
		/// the column name; passing fromFlatten as true skips this third case.
		/// </summary>
		protected internal virtual void WriteElementValue(string name, bool fromFlatten) {
			string pn	= this.PathBuffer.ToString();
			if ( this.HasValueMap && this.NameMap.ContainsKey(pn) ) {
				this.OutputBuilder.AddColumnWithFormat(pn, (string)this.NameMap.q(pn), this.IsNullValue ? null : this.ValueBuffer.ToString());
			}
			else if ( this.hasNameElements && this.OutputBuilder.GetCurrentPathName().EndsWith("/"+JsonUtilities.WildcardToken) && this.NameElementMap.ContainsKey(this.OutputBuilder.GetCurrentPathName()+"/"+JsonUtilities.WildcardToken) ) {
				pn				= this.OutputBuilder.GetCurrentPathName() + "/"+JsonUtilities.WildcardToken;
				bool isnew		= false;
				if ( this.HasNameMap && this.WildcardPaths.Contains(pn) ) {
					this.OutputBuilder.EnterPath(pn);
					isnew		= true;
				}
				this.OutputBuilder.AddColumnWithFormat(pn+"[nameElement]", (string)this.NameElementMap.q(pn), name);
				if ( this.NameMap != null && this.NameMap.ContainsKey(pn) ) {
					this.OutputBuilder.AddColumnWithFormat(pn, (string)this.NameMap.q(pn), this.IsNullValue ? null : this.ValueBuffer.ToString());
				}
				if ( isnew ) {
					this.OutputBuilder.LeavePath();
				}
			}
			else if ( this.FlattenRepeats && !fromFlatten && this.OutputBuilder.HasCurrentPath() ) {
				this.OutputBuilder.AddColumn(pn, this.IsNullValue ? null : this.ValueBuffer.ToString());
			}
		}

		/// <summary>
		/// Pushes and pops must pair. PushPath stores an offset from PathBuffer.b() at the raised
		/// pathDepth, and PopPath hands that offset back to PathBuffer.l() and lowers pathDepth.
		/// </summary>
		protected internal void PushPath(string segment) {
			this.pathDepth++;
			this.pathOffsets[this.pathDepth]	= this.PathBuffer.b();
			this.PathBuffer.cw(segment);
		}

		protected internal void PopPath() {
			this.PathBuffer.l(this.pathOffsets[this.pathDepth]);
			this.pathDepth--;
		}

		/// <summary>
		/// Hides the base ThrowIfError and never rethrows. It moves every ready row from
		/// OutputBuilder, with the value table, into a record from EventQueue.OP(). It then calls
		/// EventQueue.OL() when no Sink is set, and otherwise passes the queue to Sink.Y().
		/// </summary>
		protected internal new void ThrowIfError() {
			while ( this.OutputBuilder.HasRows() ) {
				IPropertyBag record	= this.EventQueue.OP();
				record.cm(true);
				record.SetList(this.OutputBuilder.TakeFirstRow());
				record.SetTable(this.OutputBuilder.GetValueTable());

				if ( this.Sink == null ) {
					this.EventQueue.OL();
				}
				else {
					this.Sink.Y(this.EventQueue);
				}
			}
		}

		/// <summary>
		/// Example: with 8 slots and pathDepth 7, the array grows to 16 slots and slots 0 to 7 are
		/// copied.
		/// </summary>
		private void GrowPathOffsets() {
			int newSize	= this.pathOffsets.Length*2;
			int[] tmp	= new int[newSize];
			for ( int i=0; i <= this.pathDepth; i++ )
				tmp[i]	= this.pathOffsets[i];
			this.pathOffsets	= tmp;
		}

		/// <summary>
		/// Hits are cached per path, but misses are not, so an unmatched path rescans every
		/// pattern. Patterns are tried in list order and the first accepted one wins. A pattern
		/// ending in the wildcard token must also have the same slash count as the path.
		/// </summary>
		private string FindWildcardPath(string path) {
			if ( this.ResolvedPathCache.ContainsKey(path) ) {
				return (string)this.ResolvedPathCache.q(path);
			}

			for ( int i=0; i < this.WildcardPaths.M(); i++ ) {
				if ( ExpressionUtil.hm((string)this.WildcardPaths.h(i), path) ) {
					if ( ((string)this.WildcardPaths.h(i)).EndsWith(JsonUtilities.WildcardToken) && !this.SameDepth(path, (string)this.WildcardPaths.h(i)) ) {
						continue;
					}
					this.ResolvedPathCache.q(path, this.WildcardPaths.h(i));
					return (string)this.WildcardPaths.h(i);
				}
			}
			return null;
		}

		/// <summary>
		/// Compares slash counts only; for example, "/json/a/b" and "/json/%/b" both have three.
		/// </summary>
		private bool SameDepth(string path, string pattern) {
			int pathSlashes	= -1;
			int patternSlashes		= -1;
			for ( int ctr=0; ctr < path.Length; ctr++ ) {
				if ( path[ctr] == '/' ) {
					pathSlashes++;
				}
			}
			for ( int ctr=0; ctr < pattern.Length; ctr++ ) {
				if ( pattern[ctr] == '/' ) {
					patternSlashes++;
				}
			}
			bool ret	= pathSlashes == patternSlashes;
			return ret;
		}
		public static int DefaultInputFormat	= TableRowWriter.OutputPlain;
		public static int DefaultOutputFormat		= TableRowWriter.OutputNested;
		public static int StateNone		= 0;
		public static int StateValue		= 1;
	}
}
