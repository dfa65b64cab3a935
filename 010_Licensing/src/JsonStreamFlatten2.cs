/*
 * Extends JsonStream2 with a second path, KeyBuffer, that records array positions as "[n]" so that
 * values can be matched against keys such as "/json/items[2]". Reset and AppendLine update
 * KeyBuffer alongside the base path. WriteElement tries the indexed keys first and then falls back
 * to the base lookup with fromFlatten set.
 */
using System;

namespace Licensing
{
	internal class JsonStreamFlatten2 : JsonStream2 {
		protected internal bool HasInnerArrayIndex;
		protected internal bool EndsWithArrayIndex;
		protected internal CharBuffer KeyBuffer;
		private int[] keyOffsets;
		private int keyDepth;
		/// <summary>
		/// The flags are set by scanning the mapped keys. A key ending in ']' enables
		/// trailing-index lookup, and a key with '[' after its first character enables inner-index
		/// lookup. A later call never clears either flag.
		/// </summary>
		public override void SetKeyMap(OrderedMap map) {
			base.SetKeyMap(map);

			if ( this.HasValueMap ) {
				PIN keys	= this.NameMap.o();
				while ( keys.cm() ) {
					string key	= (string)keys.OZ();
					if ( !this.EndsWithArrayIndex && key.EndsWith("]") ) {
						this.EndsWithArrayIndex	= true;
					}
					if ( !this.HasInnerArrayIndex && key.IndexOf('[') > 0 ) {
						this.HasInnerArrayIndex	= true;
					}
				}
			}
		}
		public override void Reset(string token) {
			if ( this.ParseError != null )
				return;

			base.Reset(token);
			// KeyBuffer is only updated while an output path is active.
			if ( !this.OutputBuilder.HasCurrentPath() )
				return;
			try {
				// When KeyBuffer is deeper than the current output path name, a bracket token
				// pushes "[n]" from PathStack.f when the parent stack entry is '['. Otherwise it
				// pushes an empty segment, so PopKey still has a level to undo. A name token
				// pushes "/token".
				if ( this.KeyBuffer.b() > this.OutputBuilder.GetCurrentPathName().Length ) {
					if ( this.arrayStarted || this.objectStarted ) {
						int indexOfLastName	= this.PathStack.s()-2;
						if ( this.PathStack.J(indexOfLastName).Equals("[") ) {
							this.PushKey("["+this.PathStack.f(indexOfLastName)+"]");
						}
						else {
							this.PushKey("");
						}
					}
					else {
						this.PushKey("/"+token);
					}
				}
				else {
					if ( this.arrayStarted && JsonUtilities.IsNestedInArray(this.PathStack, this.PathStack.s()-1) ) {
						int indexOfLastName	= this.PathStack.s()-2;
						if ( this.PathStack.J(indexOfLastName).Equals("[") ) {
							this.PushKey("["+this.PathStack.f(indexOfLastName)+"]");
						}
						else {
							this.PushKey("");
						}
					}
					else {
						// Otherwise KeyBuffer restarts as a copy of PathBuffer, except when an
						// array opens directly inside an array, which pushes an index instead.
						this.keyDepth		= -1;
						this.KeyBuffer.l(0);
						this.PushKey(this.PathBuffer.ToString());
					}
				}
			} catch ( System.Exception e ) {
				this.ParseError	= e;
			}
		}
		public override void AppendLine(string token) {
			if ( this.ParseError != null )
				return;

			try {
				base.AppendLine(token);
				// A key level is popped only after tokens for which qV does not hold, and PopKey
				// ignores an empty key stack.
				if ( !ExpressionUtil.qV(token) ) {
					this.PopKey();
				}
			} catch ( System.Exception e ) {
				this.ParseError	= e;
			}
		}
		protected internal override void WriteElement(string name) {
			// For a nameless value, the trailing index is appended before lookup. For example,
			// KeyBuffer "/json/tags" with f(stackIndex) of 2 looks up "/json/tags[2]".
			if ( this.EndsWithArrayIndex && ExpressionUtil.qV(name) ) {
				int stackIndex		= this.PathStack.s()-1;
				string nt	= this.KeyBuffer.ToString()+"["+this.PathStack.f(stackIndex)+"]";
				if ( this.NameMap != null && this.NameMap.ContainsKey(nt) ) {
					this.OutputBuilder.AddColumnWithFormat(nt, (string)this.NameMap.q(nt), this.IsNullValue ? null : this.ValueBuffer.ToString());
				}
			}

			// An exact KeyBuffer match writes the mapped column and returns. When that key
			// contains '[' and differs in length from PathBuffer, the base path-based write also
			// runs.
			if ( this.HasInnerArrayIndex ) {
				string nd	= this.KeyBuffer.ToString();
				if ( this.NameMap != null && this.NameMap.ContainsKey(nd) ) {
					this.OutputBuilder.AddColumnWithFormat(nd, (string)this.NameMap.q(nd), this.IsNullValue ? null : this.ValueBuffer.ToString());
					if ( nd.IndexOf("[") > 0 && nd.Length != this.PathBuffer.b() ) {
						base.WriteElementValue(name, true);
					}
					return;
				}
			}

			// With FlattenRepeats, unmapped values become columns named by KeyBuffer; mapped
			// values are left to the keyed writes.
			if ( this.FlattenRepeats && this.OutputBuilder.HasCurrentPath() ) {
				string nn	= this.KeyBuffer.ToString();
				if ( !this.HasValueMap || !this.NameMap.ContainsKey(nn) ) {
					this.OutputBuilder.AddColumn(nn, this.IsNullValue ? null : this.ValueBuffer.ToString());
				}
			}

			// Passing fromFlatten as true keeps the base from adding its own unindexed
			// FlattenRepeats column.
			base.WriteElementValue(name, true);
		}
		private void PushKey(string segment) {
			this.keyDepth++;
			this.keyOffsets[this.keyDepth]	= this.KeyBuffer.b();
			this.KeyBuffer.cw(segment);
		}
		private void PopKey() {
			if ( this.keyDepth < 0 )
				return;
			this.KeyBuffer.l(this.keyOffsets[this.keyDepth]);
			this.keyDepth--;
		}
	}
}
