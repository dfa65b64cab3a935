/*
 * Turns a stream of XML parser callbacks into table rows. BeginElement and FinishElement maintain
 * CurrentPath, a '/'-joined element path with a stack of restore offsets, alongside a NameStack.
 * Any path that has had a child element goes into SeenPaths. A path listed in Elements, or matched
 * by a wildcard pattern in ValueStack, opens a record path on Writer. Text and attributes below it
 * become columns, formatted through PathFilter when a filter matches, and FlushRecords hands
 * finished rows to Sink or Output. Initialize must run before the callbacks; Finish closes the run
 * and rethrows any captured Error.
 */
using System;

namespace Licensing {
	internal class XmlStreamFlatten2 : XmlStreamBase, ITextWriter {
		/// <summary>
		/// Normalized filter keys, each mapped to the value Writer receives as the column format;
		/// set by BuildPathFilter.
		/// </summary>
		protected internal OrderedMap PathFilter = null;

		public static int DefaultWriteFlags = TableRowWriter.OutputPlain;

		public static int DefaultEscapeFlags = TableRowWriter.OutputNested;

		/// <summary>
		/// Exact record paths. Initialize adds to this list, so it has to be assigned before
		/// Initialize is called.
		/// </summary>
		protected internal ObjectList Elements = null;

		/// <summary>
		/// Record patterns containing WildcardToken after their first character, filled by
		/// Initialize; FindWildcardPath tries them in order.
		/// </summary>
		protected internal ObjectList ValueStack = null;

		protected internal bool HasFilter = false;

		/// <summary>
		/// Gates every column that is not a filter match.
		/// </summary>
		protected internal bool IsRepeating = true;

		protected internal bool RequiresFlush = false;

		private bool preserveWhitespace = true;

		protected internal bool HasWildcard = false;

		protected internal bool HasAttributes = false;

		protected internal OrderedMap AttributePaths = null;

		/// <summary>
		/// Results of FindWildcardPath lookups, keyed by element path; a path with no match is not
		/// stored.
		/// </summary>
		protected internal OrderedMap PathCache = null;

		/// <summary>
		/// Every path that has had a child element. FinishElement uses it to skip writing a value
		/// for such an element.
		/// </summary>
		protected internal OrderedMap SeenPaths = null;

		/// <summary>
		/// Set when "/" is a record path: the whole document is then one record, entered before the
		/// root element and left in Finish.
		/// </summary>
		protected internal bool HasIndexed = false;

		private bool emitRepeatPath = false;

		protected internal TableRowWriter Writer;

		protected internal IVariableScope Output = null;

		protected internal WriterOptions Options;

		protected internal RecordListener Sink = null;

		protected internal CharBuffer CurrentPath = new CharBuffer(128);

		/// <summary>
		/// pathOffsets[k] is the offset PopPath restores for the k-th pushed segment; pathDepth -1
		/// means no segment is pushed.
		/// </summary>
		private int[] pathOffsets;

		private int pathDepth = -1;

		protected internal XmlStreamBase.NameStack Names;

		protected internal CharBuffer Buffer;

		/// <summary>
		/// True for an element reported as empty, which makes a filtered column get null instead of
		/// Buffer's text.
		/// </summary>
		protected internal bool IsEmpty = false;

		/// <summary>
		/// Path of the parent, captured in BeginElement before the new segment is pushed.
		/// </summary>
		protected internal string CurrentKey = null;

		/// <summary>
		/// Name of the element that last opened a wildcard record; BeginElement uses it to build
		/// the same key FinishElement checks.
		/// </summary>
		protected internal string LastName = null;

		protected internal string ElementName = null;

		public XmlStreamFlatten2() {
		}

		public virtual void Initialize(ColumnList<string> paths) {
			Options = new WriterOptions(this);
			Options.r(false);
			Options.i(false);
			Options.rD("CacheContent=False");
			Options.rD("Charset=" + this.Charset);
			Options.rD("StringProcessingOptions=1");
			Options.rD("DisableEvalEntityEvent=True");
			Options.rD("PreserveWhitespace=" + preserveWhitespace);
			bool boq;
			// With no paths only "/" is added to Elements, and HasIndexed stays false.
			if (paths.K() == 0) {
				Elements.Add("/");
			} else {
				using (NameEnumerator<string> enumerator = paths.M()) {
					while (enumerator.MoveNext()) {
						string text = enumerator.Current;
						// Paths are normalized with "[0]" removed. A wildcard after the first
						// character sends a path to ValueStack and any other path goes to
						// Elements.
						string path = NormalizePath(text, true);
						boq = path.IndexOf(WildcardToken) > 0;
						if (boq) {
							ValueStack.Add(path);
						} else {
							Elements.Add(path);
							boq = path.Length == 1;
							if (boq) {
								HasIndexed = true;
							}
						}
					}
				}
			}
			Writer.ResetWriter();
			CurrentPath.l(0);
			// The offset stack starts at 64 slots and BeginElement grows it, so Initialize must
			// run before the first element.
			pathOffsets = new int[64];
			pathDepth = -1;
			HasFilter = PathFilter != null && PathFilter.M() > 0;
			HasWildcard = ValueStack != null && ValueStack.M() > 0;
		}

		public virtual void Finish() {
			// For a whole-document record, the open path is left and its rows flushed before the
			// writer is reset. Errors from the callbacks surface only through ThrowIfError.
			bool bos = HasIndexed && Writer.HasCurrentPath();
			if (bos) {
				Writer.LeavePath();
				FlushRecords();
			}
			Writer.ResetWriter();
			ThrowIfError();
		}

		public virtual RenameMap<string, string> GetAttributeMap() {
			throw new LogException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}

		public virtual RenameMap<string, string> GetFlattenedMap() {
			throw new LogException("XmlStream", "Use XmlStreamFlatten for flattening functionality.");
		}

		public virtual void ApplyFilter(OrderedMap filter) {
			BuildPathFilter(filter, true);
		}

		protected internal void BuildPathFilter(OrderedMap filter, bool removeZeroIndex) {
			// HasFilter follows the filter passed in, not the converted map, so a null or empty
			// filter turns filtering off.
			PathFilter = ConvertTable(filter, LowerCaseKeys, removeZeroIndex);
			HasFilter = (filter != null) && filter.M() > 0;
			bool bot = HasFilter;
			if (bot) {
				var keys = PathFilter.o();
				for (;;) {
					bot = !keys.cm();
					if (bot) {
						break;
					}
					string text = (string)keys.OZ();
					// A key with an attribute predicate such as "[@type=x]" sets HasAttributes.
					// The part before the predicate goes into AttributePaths, which
					// FlushPendingValues consults.
					bool flag4 = text.Contains("[@");
					if (flag4) {
						int i = text.LastIndexOf('/');
						int j = StringUtil2.b(text, i).IndexOf("[@");
						flag4 = j > 0;
						if (flag4) {
							HasAttributes = true;
							flag4 = AttributePaths == null;
							if (flag4) {
								AttributePaths = new OrderedMap();
							}
							AttributePaths.q(StringUtil2.i(text, 0, i + j), "");
						}
					}
				}
			}
		}

		public virtual void SetAggregateMode(bool aggregate) {
			throw new LogException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}

		public virtual void ApplyAggregateFilter(OrderedMap map) {
			throw new LogException("XmlStream", "Use XmlStreamAggregate for aggregate functionality.");
		}

		public virtual void WriteText(string text) {
			bool bov = Error != null;
			if (!bov) {
				try {
					// Text collects in Buffer until FinishElement writes it; a failure is stored
					// in Error rather than thrown.
					Buffer.cw(text);
				} catch (Exception ex) {
					Error = ex;
				}
			}
		}

		public virtual void BeginElement(string prefix, string local, string rawname, bool empty) {
			bool bow = Error != null;
			if (bow) {
				return;
			}
			IsEmpty = empty;
			try {
				// Grown before PushPath so that pathOffsets has a slot for the new segment.
				bow = pathDepth == pathOffsets.Length - 1;
				if (bow) {
					GrowOffsets();
				}
				// A colon at index 0 is not taken as a prefix separator, because num must be above
				// 0.
				int num = local.IndexOf(':');
				bow = num > 0;
				if (bow) {
					ElementName = StringUtil2.b(local, num + 1);
				} else {
					ElementName = local;
				}
				Names.Push(ElementName);
				string text = null;
				// CurrentPath still names the parent here, so SeenPaths gains the parent's path;
				// having a child is what marks a path as seen.
				CurrentKey = CurrentPath.ToString();
				bow = !SeenPaths.Contains(CurrentKey);
				if (bow) {
					SeenPaths.q(CurrentKey, "");
				}
				// When the parent is the open wildcard record, the key FinishElement builds for it
				// from its path and ElementName is also marked as seen.
				bow = HasWildcard && (Writer.GetCurrentPathName().Equals(CurrentKey) && CurrentKey.EndsWith("/" + WildcardToken));
				if (bow) {
					text = StringUtil2.i(CurrentKey, 0, CurrentKey.Length - 1) + LastName;
					SeenPaths.q(text, "");
				}
				// For a whole-document record, "/" is entered just before the root element is
				// pushed.
				bow = (HasIndexed && !Writer.HasCurrentPath() && CurrentPath.b() == 0);
				if (bow) {
					Writer.EnterPath("/");
				}
				PushPath("/" + ElementName);
				text = CurrentPath.ToString();
				bow = HasWildcard;
				if (bow) {
					string text2 = FindWildcardPath(text);
					bow = !ExpressionUtil.qV(text2);
					if (bow) {
						// A newly matched pattern closes the previous record: rows still held are
						// flushed before Writer enters the pattern.
						bow = !Writer.GetCurrentPathName().Equals(text2);
						if (bow) {
							FlushRecords();
							Writer.EnterPath(text2);
							bow = emitRepeatPath;
							if (bow) {
								CharBuffer repeatPath = new CharBuffer();
								for (int index = 0; index < Names.Depth(); index++) {
									repeatPath.cw("/").cw(Names.NameAt(index));
								}
								Writer.AddColumnWithFormat(text2 + "[_repeatpath]", "_repeatpath", repeatPath.ToString());
								Writer.AddColumnWithFormat(text2 + "[_wildcardrepeatpath]", "_wildcardrepeatpath", ExpressionUtil.jc(text2, "%", "*"));
							}
							// CurrentPath is rebuilt from text2 and the offset stack from its
							// slashes. For "/a/%" the slashes at 0 and 2 give offsets 0 and 2 and
							// pathDepth 1.
							CurrentPath.l(0);
							CurrentPath.cw(text2);
							int slash = -1;
							pathDepth = -1;
							do {
								slash++;
								slash = text2.IndexOf('/', slash);
								bow = slash >= 0;
								if (bow) {
									pathDepth++;
									pathOffsets[pathDepth] = slash;
								}
							} while (bow);
							LastName = ElementName;
						}
					}
				}
				// An exact record path also flushes earlier rows before Writer enters it.
				bow = Elements.Contains(text);
				if (bow) {
					FlushRecords();
					bow = emitRepeatPath && !Writer.GetCurrentPathName().Equals(text);
					if (bow) {
						Writer.EnterPath(text);
						Writer.AddColumnWithFormat(text + "[_repeatpath]", "_repeatpath", text);
					} else {
						Writer.EnterPath(text);
					}
				}
				bow = RequiresFlush;
				if (bow) {
					FlushPendingValues();
				}
			} catch (Exception ex2) {
				Error = ex2;
			}
		}

		/// <summary>
		/// Decides for each closing element whether to write a value. An element that had children
		/// is only popped; a leaf gets Buffer written; closing the open record path also leaves it
		/// on Writer.
		/// </summary>
		public virtual void FinishElement(string prefix, string local, string rawname, bool empty) {
			bool bpa = Error != null;
			if (bpa) {
				return;
			}
			bpa = local.IndexOf(':') > 0;
			if (bpa) {
				ElementName = StringUtil2.b(local, local.IndexOf(':') + 1);
			} else {
				ElementName = local;
			}
			string text = CurrentPath.ToString();
			bool flag = false;
			bpa = Writer.HasCurrentPath() && text.Equals(Writer.GetCurrentPathName());
			if (bpa) {
				try {
					// With a wildcard record, the key is built from ElementName the same way
					// BeginElement stored it, so a record element with children writes no value of
					// its own.
					bpa = !SeenPaths.ContainsKey(HasWildcard && text.EndsWith("/" + WildcardToken) ? StringUtil2.i(text, 0, text.Length - 1) + ElementName : text);
					if (bpa) {
						WriteElementValue(ElementName);
					}
					Writer.LeavePath();
					// Marks the value as written so the leaf step below does not write it again.
					flag = true;
				} catch (Exception ex) {
					Error = ex;
				}
			}
			// pathDepth 0 means the root element is closing. Its value goes into an open
			// whole-document record; otherwise the remaining rows are flushed.
			bpa = pathDepth == 0;
			if (bpa) {
				try {
					bpa = HasIndexed && Writer.HasCurrentPath();
					if (bpa) {
						WriteElementValue(ElementName);
					} else {
						FlushRecords();
					}
					IsEmpty = false;
					Buffer.l(0);
					Names.Pop();
					PopPath();
					return;
				} catch (Exception ex3) {
					Error = ex3;
				}
			} else {
				// Elements that had children are popped without writing a value.
				bpa = HasWildcard && text.EndsWith("/" + WildcardToken);
				if (bpa) {
					bpa = SeenPaths.ContainsKey(StringUtil2.i(text, 0, text.Length - 1) + ElementName);
					if (bpa) {
						Names.Pop();
						PopPath();
						return;
					}
				} else {
					bpa = SeenPaths.ContainsKey(text);
					if (bpa) {
						Names.Pop();
						PopPath();
						return;
					}
				}
			}
			bpa = flag;
			if (!bpa) {
				try {
					WriteElementValue(ElementName);
				} catch (Exception ex5) {
					Error = ex5;
				}
			}
			IsEmpty = false;
			Buffer.l(0);
			Names.Pop();
			PopPath();
		}

		public void WriteString(string ch, string text) {
			bool bpb = Error != null;
			if (!bpb) {
				// Same as WriteText, except that the first argument is ignored and no exception is
				// caught.
				Buffer.cw(text);
			}
		}

		/// <summary>
		/// These callbacks are accepted and ignored, so the events they receive (processing
		/// instructions, entities, whitespace, raw attributes, comments and the rest here) add
		/// nothing to the rows.
		/// </summary>
		public void WriteProcessingInstruction(string text) {
		}

		public void WriteCharEntity(int code, string name) {
		}

		public void WriteDocType(string name, string[] ids) {
		}

		public void WriteEntityRef(string name) {
		}

		public void WriteEvdeFen(string text) {
		}

		public void WriteWhitespace(string text) {
		}

		public void WriteRawAttribute(string name, string value) {
		}

		public void WriteComment(string text) {
		}

		/// <summary>
		/// Handles each Options entry i in turn. The key is CurrentPath plus "@" and u(i);
		/// predicate keys are tried first when AttributePaths holds that key.
		/// </summary>
		protected internal virtual void FlushPendingValues() {
			int num = Options.C();
			for (int i = 0; i < num; i++) {
				string text = CurrentPath.ToString() + "@" + Options.u(i);
				bool bpc = HasAttributes && AttributePaths.ContainsKey(text);
				if (bpc) {
					for (int j = 0; j < num; j++) {
						bool bpd = i == j;
						if (!bpd) {
							// With u(0) "id", rL(0) "7", u(1) "type" and rL(1) "x" on "/r/item",
							// entry 0 tries "/r/item@id[@type=x]".
							string text2 = "[@" + Options.u(j) + "=" + Options.rL(j) + "]";
							string text3 = text + text2;
							bool flag7 = PathFilter.ContainsKey(text3);
							if (flag7) {
								AddPathValue(text3, Options.u(i), Options.rL(i), true);
							}
						}
					}
				}
				AddValue(text, Options.u(i), Options.rL(i));
			}
		}

		protected internal virtual void WriteElementValue(string name) {
			WriteValueWithFlag(name, false);
		}

		protected internal virtual void WriteValueWithFlag(string name, bool skipColumn) {
			string text = CurrentPath.ToString();
			// A filter match wins, using the filter's value as the column format and null for an
			// empty element. Otherwise a plain column needs IsRepeating, an open record path and
			// skipColumn false.
			bool flag = HasFilter && PathFilter.ContainsKey(text);
			if (flag) {
				Writer.AddColumnWithFormat(text, (string)PathFilter.q(text), IsEmpty ? null : Buffer.ToString());
			} else {
				flag = IsRepeating && !skipColumn && Writer.HasCurrentPath();
				if (flag) {
					// For a pattern ending in the token, the column key ends in the element name
					// instead, built as in FinishElement.
					flag = HasWildcard && (ValueStack.Contains(text) && text.EndsWith("/" + WildcardToken));
					if (flag) {
						text = StringUtil2.i(text, 0, text.Length - 1) + name;
					}
					Writer.AddColumn(text, Buffer.ToString());
				}
			}
		}

		protected internal virtual void AddValue(string path, string name, string value) {
			AddPathValue(path, name, value, false);
		}

		protected internal virtual void AddPathValue(string path, string name, string value, bool force) {
			string columnName = null;
			// force suppresses only the plain column, never the filter match.
			bool flag = HasFilter && PathFilter.ContainsKey(path);
			if (flag) {
				Writer.AddColumnWithFormat(path, (string)PathFilter.q(path), value);
			} else {
				flag = IsRepeating && !force && Writer.HasCurrentPath();
				if (flag) {
					flag = HasWildcard && (path.Contains(WildcardToken));
					if (flag) {
						// An attribute placed directly on the record element is named by its bare
						// name. WildcardToken is then taken out of the key.
						flag = path.StartsWith(Writer.GetCurrentPathName() + "@");
						if (flag) {
							columnName = name;
						}
						path = ExpressionUtil.jc(path, WildcardToken, "");
					}
					Writer.AddColumnWithFormat(path, columnName, value);
				}
			}
		}

		/// <summary>
		/// Saves the offset PopPath will restore, so every push must be matched by one pop.
		/// </summary>
		protected internal void PushPath(string name) {
			pathDepth++;
			pathOffsets[pathDepth] = CurrentPath.b();
			CurrentPath.cw(name);
		}

		protected internal void PopPath() {
			bool bpg = pathDepth < 0;
			if (!bpg) {
				CurrentPath.l(pathOffsets[pathDepth]);
				pathDepth--;
			}
		}

		private void GrowOffsets() {
			// Doubles the length and copies only the used slots, 0 to pathDepth.
			int num = pathOffsets.Length * 2;
			int[] array = new int[num];
			for (int i = 0; i <= pathDepth; i++) {
				array[i] = pathOffsets[i];
			}
			pathOffsets = array;
		}

		protected internal virtual void FlushRecords() {
			// Drains every row Writer holds. Each row becomes one record together with Writer's
			// value table and is handed to Sink when one is set, otherwise to Output.OL().
			while (Writer.HasRows()) {
				IPropertyBag record = Output.OP();
				record.cm(true);
				record.SetList(Writer.TakeFirstRow());
				record.SetTable(Writer.GetValueTable());
				bool bpg = Sink == null;
				if (bpg) {
					Output.OL();
				} else {
					Sink.Y(Output);
				}
			}
		}

		/// <summary>
		/// Returns the first ValueStack pattern that ExpressionUtil.hm accepts for the path, but a
		/// pattern ending in WildcardToken must also pass SameDepth. Hits are stored in PathCache;
		/// a miss returns null.
		/// </summary>
		private string FindWildcardPath(string path) {
			string result;
			bool bph = PathCache.ContainsKey(path);
			if (bph) {
				result = (string)PathCache.q(path);
			} else {
				for (int i = 0; i < ValueStack.M(); i++) {
					bph = ExpressionUtil.hm((string)ValueStack.h(i), path);
					if (bph) {
						bph = ((string)ValueStack.h(i)).EndsWith(WildcardToken) && !SameDepth(path, (string)ValueStack.h(i));
						if (!bph) {
							PathCache.q(path, ValueStack.h(i));
							result = (string)ValueStack.h(i);
							return result;
						}
					}
				}
				result = null;
			}
			return result;
		}

		/// <summary>
		/// Compares slash counts. "/a/b" and "/a/%" both have two and match, while "/a/b/c" has
		/// three, so "/a/%" is not used for it.
		/// </summary>
		private bool SameDepth(string path, string pattern) {
			int pathSlashes = -1;
			int patternSlashes = -1;
			for (int i = 0; i < path.Length; i++) {
				bool piv = path[i] == '/';
				if (piv) {
					pathSlashes++;
				}
			}
			for (int l = 0; l < pattern.Length; l++) {
				bool piw = pattern[l] == '/';
				if (piw) {
					patternSlashes++;
				}
			}
			bool pix = pathSlashes == patternSlashes;
			return pix;
		}
	}
}
