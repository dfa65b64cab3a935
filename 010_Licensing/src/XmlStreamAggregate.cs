/*
 * Extends the flattening parser so values inside a record are keyed by ArrayPath, a second path
 * that adds a "[n]" sibling index after a repeated parent. BeginElement first lets the base class
 * update CurrentPath and the open record path, then extends ArrayPath; FinishElement lets the base
 * write before ArrayPath is popped. Each text or attribute value is matched against the filter in
 * order: an "[n]"-suffixed key, then an array-path key, then a plain column. Whatever is left goes
 * to the base behaviour. ApplyFilter sets the flags that switch these steps on and fills
 * ArrayRenames for keys ending in "[0]".
 */
using System;

namespace Licensing {
	internal class XmlStreamAggregate : XmlStreamFlatten2 {
		/// <summary>
		/// Set by ApplyFilter when any filter key has a '[' after its first character; it enables
		/// the array-path match in WriteValueWithFlag and AddValue.
		/// </summary>
		protected internal bool HasArrayItems = false;

		/// <summary>
		/// Set when a key's trailing "[0]" is also its first "[0]"; it enables the ArrayRenames
		/// lookups.
		/// </summary>
		protected internal bool HasZeroIndex = false;

		/// <summary>
		/// Set when a key, without its attribute part, ends in ']'; it enables the "[n]"-suffixed
		/// lookups.
		/// </summary>
		protected internal bool HasSingleItems = false;

		protected internal CharBuffer ArrayPath = new CharBuffer();

		/// <summary>
		/// Offsets restored by PopArrayPath, one per pushed segment; arrayDepth -1 means none is
		/// pushed.
		/// </summary>
		private int[] arrayOffsets = null;

		private int arrayDepth = -1;

		protected internal RenameMap<string, string> ArrayRenames = new RenameMap<string, string>();

		/// <summary>
		/// CurrentPath as it was before the base class pushed the new element.
		/// </summary>
		protected internal string ParentPath = null;

		/// <summary>
		/// Cleared at the start of BeginElement and set once ArrayPath is ready; FlushPendingValues
		/// adds nothing while it is false.
		/// </summary>
		private bool collecting;

		public XmlStreamAggregate() {
		}

		public override void ApplyFilter(OrderedMap filter) {
			// Passing false keeps "[0]" in the keys, unlike the base ApplyFilter.
			BuildPathFilter(filter, false);
			bool hasFilter = HasFilter;
			if (hasFilter) {
				var keys = PathFilter.o();
				while (keys.cm()) {
					string text = (string)keys.OZ();
					string str = "";
					// A '@' after the first character splits off the attribute part as str. str is
					// appended to both sides of a rename.
					int num = text.IndexOf('@');
					bool flag = num > 0;
					if (flag) {
						str = StringUtil2.b(text, num);
						text = StringUtil2.i(text, 0, num);
					}
					flag = (this.HasSingleItems || !text.EndsWith("]"));
					if (!flag) {
						this.HasSingleItems = true;
					}
					flag = text.IndexOf('[') > 0;
					if (flag) {
						HasArrayItems = true;
						// For "/r/p[0]" the index 4 equals Length 7 minus 3, so the flag is set;
						// for "/r/p[0]/v" 4 is below 6, so it is not.
						flag = text.IndexOf("[0]") >= text.Length - 3;
						if (flag) {
							HasZeroIndex = true;
							string text2 = ExpressionUtil.jc(text, "[0]", "");
							flag = text.EndsWith("[0]");
							if (flag) {
								text = StringUtil2.i(text, 0, text.Length - 3);
							}
							ArrayRenames.X(text2 + str, text + str);
						}
					}
				}
			}
		}

		public override void BeginElement(string prefix, string local, string rawname, bool empty) {
			bool flag = Error != null;
			if (flag) {
				return;
			}
			// Cleared before the base call because base.BeginElement may call FlushPendingValues.
			// This override must not add values before ArrayPath is extended for the new element.
			collecting = false;
			ParentPath = CurrentPath.ToString();
			base.BeginElement(prefix, local, rawname, empty);
			flag = Writer.HasCurrentPath();
			if (!flag) {
				return;
			}
			try {
				// CountAt(Depth() - 2) is the parent's sibling count, because the new element is
				// already on top of Names. Under a second <p>, a <v> pushes "[1]/v"; under the
				// first <p> it pushes "/v".
				flag = ArrayPath.b() > Writer.GetCurrentPathName().Length;
				if (flag) {
					flag = Names.CountAt(Names.Depth() - 2) > 0 && ParentPath.Length > Writer.GetCurrentPathName().Length &&
							SeenPaths.ContainsKey(ParentPath);
					if (flag) {
						PushArrayPath("[" + Names.CountAt(Names.Depth() - 2) + "]/" + ElementName);
					} else {
						PushArrayPath("/" + ElementName);
					}
				} else {
					// At or above the record path, arrayDepth restarts and CurrentPath is pushed
					// as the new base of ArrayPath.
					arrayDepth = -1;
					ArrayPath.l(0);
					PushArrayPath(CurrentPath.ToString());
				}
				collecting = true;
				// Flushing again after collecting is set writes the element's pending values with
				// ArrayPath keys.
				FlushPendingValues();
			} catch (Exception ex) {
				Error = ex;
			}
		}

		public override void FinishElement(string prefix, string local, string rawname, bool empty) {
			bool bpj = Error != null;
			if (!bpj) {
				try {
					base.FinishElement(prefix, local, rawname, empty);
					// Popped only after the base call, because the base's value write calls back
					// into this class's WriteElementValue, which reads ArrayPath.
					PopArrayPath();
				} catch (Exception ex) {
					Error = ex;
				}
			}
		}

		protected internal override void FlushPendingValues() {
			bool bpj = Writer.HasCurrentPath();
			if (!bpj) {
				base.FlushPendingValues();
			} else {
				bpj = collecting;
				if (bpj) {
					int num = Options.C();
					for (int i = 0; i < num; i++) {
						string text;
						// The "[n]@" form is used only for a repeated element (count above 0)
						// whose path is already in SeenPaths.
						bool flag3 = Names.PeekCount() > 0 && CurrentPath.b() > Writer.GetCurrentPathName().Length && SeenPaths.ContainsKey(CurrentPath.ToString());
						if (flag3) {
							text = ArrayPath.ToString() + "[" + Names.PeekCount() + "]@" + Options.u(i);
						} else {
							text = ArrayPath.ToString() + "@" + Options.u(i);
						}
						AddValue(text, Options.u(i), Options.rL(i));
					}
				}
			}
		}

		protected internal override void WriteElementValue(string name) {
			WriteValueWithFlag(name, false);
		}

		protected internal override void WriteValueWithFlag(string name, bool skipColumn) {
			string text = ArrayPath.ToString();
			bool flag = HasZeroIndex;
			if (flag) {
				flag = ArrayRenames.ContainsKey(text);
				if (flag) {
					text = ArrayRenames.h(text);
				}
			}
			flag = HasSingleItems;
			if (flag) {
				// With PeekCount 2 and text "/r/p", the key tried is "/r/p[2]"; a match here does
				// not stop the later steps.
				string text2 = text + "[" + Names.PeekCount() + "]";
				flag = PathFilter.ContainsKey(text2);
				if (flag) {
					Writer.AddColumnWithFormat(text2, (string)PathFilter.q(text2), IsEmpty ? null : Buffer.ToString());
				}
			}
			flag = skipColumn;
			// With skipColumn set, only the "[n]" match above applies.
			if (flag) {
				return;
			}
			flag = HasArrayItems;
			if (flag) {
				flag = PathFilter.ContainsKey(text);
				if (flag) {
					Writer.AddColumnWithFormat(text, (string)PathFilter.q(text), IsEmpty ? null : Buffer.ToString());
					// For an indexed path the base still gets its own filter check on CurrentPath,
					// but skipColumn true stops it from adding a plain column.
					flag = text.IndexOf('[') > 0;
					if (flag) {
						base.WriteValueWithFlag(name, true);
					}
					return;
				}
			}
			flag = IsRepeating && Writer.HasCurrentPath();
			if (flag) {
				flag = HasWildcard && (CurrentPath.Y(WildcardToken) > 0);
				if (flag) {
					base.WriteValueWithFlag(name, false);
					return;
				}
				flag = HasFilter && PathFilter.ContainsKey(text);
				if (!flag) {
					Writer.AddColumn(text, IsEmpty ? null : Buffer.ToString());
				} else {
					base.WriteValueWithFlag(name, false);
					return;
				}
			}
			// Passing true means the base only adds a column when CurrentPath itself is a filter
			// key.
			base.WriteValueWithFlag(name, true);
		}

		protected internal override void AddValue(string path, string name, string value) {
			bool flag = HasZeroIndex;
			if (flag) {
				flag = ArrayRenames.ContainsKey(path);
				if (flag) {
					path = ArrayRenames.h(path);
				}
			}
			flag = HasSingleItems;
			if (flag) {
				// With PeekCount 2 and name "id", the key tried ends in "[2]@id".
				string text2 = StringUtil2.i(path, 0, path.LastIndexOf('@')) + "[" + Names.PeekCount() + "]@" + name;
				flag = PathFilter.ContainsKey(text2);
				if (flag) {
					Writer.AddColumnWithFormat(text2, (string)PathFilter.q(text2), value);
				}
			}
			flag = HasArrayItems;
			if (flag) {
				flag = PathFilter.ContainsKey(path);
				if (flag) {
					Writer.AddColumnWithFormat(path, (string)PathFilter.q(path), value);
					flag = path.IndexOf("[") > 0;
					if (flag) {
						// force true leaves only the base's filter check on CurrentPath@name and
						// suppresses its plain column.
						base.AddPathValue(CurrentPath.ToString() + "@" + name, name, value, true);
					}
					return;
				}
			}
			flag = IsRepeating && Writer.HasCurrentPath();
			if (flag) {
				Writer.AddColumn(path, value);
			} else {
				flag = HasFilter;
				if (flag) {
					base.AddPathValue(CurrentPath.ToString() + "@" + name, name, value, true);
				}
			}
		}

		private void PushArrayPath(string s) {
			arrayDepth++;
			// Array.Resize creates the array when it is null. The new length is twice the needed
			// slots, for example 2 on the first push and 6 when arrayDepth reaches 2.
			if (arrayOffsets == null || arrayDepth >= arrayOffsets.Length) {
				Array.Resize(ref arrayOffsets, (arrayDepth + 1) * 2);
			}
			arrayOffsets[arrayDepth] = ArrayPath.b();
			ArrayPath.cw(s);
		}

		private void PopArrayPath() {
			bool bpk = arrayDepth < 0;
			if (!bpk) {
				ArrayPath.l(arrayOffsets[arrayDepth]);
				arrayDepth--;
			}
		}
	}
}
