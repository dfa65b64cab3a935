/*
 * Writes a result set as a JSONP call. WriteResponse opens callback({"data":[, WriteRows appends
 * each row as an array of quoted values, and WriteContent closes the data and adds "columnnames"
 * and "columntypes" arrays. Columns come from the keys of m, and a "*" there also adds every key
 * seen in a row, so the column list can grow while rows are written.
 */
namespace Licensing {
	internal sealed class JsonpRenderer : JsonFormatter, IAuditSink, IResponseSink {
		public override void WriteRows(ExecutionContext context, CallParams row) {
			NodeList keys;
			int index;
			// Puts a comma before every row but the first.
			if (!this.firstRow) {
				base.R.cw(",");
			}
			base.R.cw("[");
			if (includeAll) {
				keys = row.yk(null, false);
				for (index = 0; index < keys.g(); index++) {
					if (!columns.Contains(keys.g(index))) {
						columns.Add(keys.g(index));
					}
				}
			}
			bool first = true;
			for (index = 0; index < columns.g(); index++) {
				// A column is written when D.M() is not positive, or D contains its name or "*".
				// With D.M() positive and holding only "id", columns [id, name] yield just the id
				// value.
				if ((D.M() <= 0 || D.ContainsKey(columns.g(index))) || D.ContainsKey("*")) {
					if (!first) {
						base.R.cw(",");
					} else {
						first = false;
					}
					base.R.cw("\"");
					base.R.cw(W(row.d((string) columns.g(index))));
					base.R.cw("\"");
				}
			}
			base.R.cw("]");
			this.firstRow = false;
			i(context);
		}
		public override void WriteResponse(ExecutionContext context) {
			context.e().yx("jsonp", "true");
			base.WriteResponse(context);
			LoadColumns();
			// The callback name from bpt.r is filtered by CallbackName before being written.
			base.R.cw(CallbackName(context.bpt.r));
			base.R.cw("({\"data\":[");
		}
		public override void WriteContent(ExecutionContext context) {
			base.R.cw("],");
			base.R.cw("\"columnnames\":[");
			bool firstName = true;
			for (int index = 0; index < columns.g(); index++) {
				if ((D.M() <= 0 || D.ContainsKey(columns.g(index))) || D.ContainsKey("*")) {
					if (!firstName) {
						base.R.cw(",");
					} else {
						firstName = false;
					}
					base.R.cw("\"");
					base.R.cw(W(ExpressionUtil.qf(Ok(columns.g(index).ToString()).ToString(), columns.g(index).ToString())));
					base.R.cw("\"");
				}
			}
			base.R.cw("],\"columntypes\":[");
			bool firstType = true;
			for (int index = 0; index < columns.g(); index++) {
				if ((D.M() <= 0 || D.ContainsKey(columns.g(index))) || D.ContainsKey("*")) {
					if (!firstType) {
						base.R.cw(",");
					} else {
						firstType = false;
					}
					// Columns without a recorded type are reported as "string".
					string type = "string";
					string column = (string)columns.g(index);
					if (columnTypes.ContainsKey(column)) {
						type = (string)columnTypes.q(column);
					}
					base.R.cw("\"");
					base.R.cw(W(type));
					base.R.cw("\"");
				}
			}
			base.R.cw("]})");

			i(context);
		}
		public override void HandleError(ExecutionContext context, LogException error) {
			base.R.cw(CallbackName(context.bpt.r));
			base.R.cw("(");
			base.HandleError(context, error);
			base.R.cw(")");
			i(context);
		}

		/// <summary>
		/// Keeps only letters, digits, '_', '$' and '.', so "cb(1);x" becomes "cb1x"; null stays
		/// null.
		/// </summary>
		private static string CallbackName(string name) {
			if (name == null) {
				return null;
			}
			System.Text.StringBuilder builder = new System.Text.StringBuilder(name.Length);
			foreach (char c in name) {
				if (char.IsLetterOrDigit(c) || c == '_' || c == '$' || c == '.') {
					builder.Append(c);
				}
			}
			return builder.ToString();
		}

		/// <summary>
		/// A "*" key turns on includeAll; any other key is appended to columns, and its L value is
		/// recorded as the type unless ExpressionUtil.qV flags it.
		/// </summary>
		private void LoadColumns() {
			if (m != null) {
				for (PIN iterator = m.o(); iterator.cm(); ) {
					string name = iterator.OZ().ToString();
					if (name.Equals("*")) {
						includeAll = true;
					} else {
						columns.Add((object) name);
						RecordSchema.ColumnInfo2 column = (RecordSchema.ColumnInfo2) m.q((object)name);
						if (!ExpressionUtil.qV(column.L)) {
							columnTypes.q((object)name, (object)column.L);
						}
					}
				}
			}
		}

		public CallParams Writer = null;
		private bool includeAll = false;
		private NodeList columns = new NodeList();
		private OrderedMap columnTypes = new OrderedMap();
		private bool firstRow = true;
	}
}
