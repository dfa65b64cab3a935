/*
 * Holds a list of IndexInfo entries and matches them by catalog, schema, table and column name,
 * checked in that order. FindIndex steps through positions and uses Compare against a probe entry
 * built from the given names. The overrides give the base list a comparer, a name-to-field lookup
 * and a null default key.
 */
using System;
using EvdeFen.Sql;

namespace Licensing {
	internal class IndexInfoList
		: ListBase<IndexInfo> {
		public IndexInfoList(IndexInfo[] a)
			: base(a) {
		}
		public IndexInfoList()
			: base(new IndexInfo[0]) {
		}

		public IndexInfo GetIndexAt(int a) {
			IndexInfo c = l(a);
			return c;
		}

		public IndexInfo[] GetAllIndexes() {
			IndexInfo[] a = e.s();
			return a;
		}

		/// <summary>
		/// Returns the first position whose entry compares equal to the probe, or -1 when none
		/// does. A position whose lookup throws is skipped, not fatal. Only the four names that
		/// Compare reads affect the match.
		/// </summary>
		public int FindIndex(string a, string c, string d, string f) {
			int g = r();
			IndexInfo h = new IndexInfo(a, c, d, null, f, false, false, -1, "A", -1, null);
			for (int m = 0; m < g; m++) {
				IndexInfo p;
				try {
					p = GetIndexAt(m);
					if (Compare(h, p) == 0) {
						return m;
					}
				}
				catch (Exception) {
				}
			}
			return -1;
		}

		/// <summary>
		/// Two entries are equal when each of the four names matches. If either entry is null they
		/// also compare equal (0).
		/// </summary>
		public override int Compare(IndexInfo a, IndexInfo c) {
			int d, f;
			if (a != null && c != null) {
				d = i(a.GetCatalogName(), c.GetCatalogName());
				if (d != 0) {
					f = d;
				} else {
					d = i(a.GetSchemaName(), c.GetSchemaName());
					if (d != 0) {
						f = d;
					} else {
						d = i(a.GetTableName(), c.GetTableName());
						if (d != 0) {
							f = d;
						} else {
							f = i(a.GetColumnName(), c.GetColumnName());
						}
					}
				}
			} else {
				f = 0;
			}
			return f;
		}

		/// <summary>
		/// An unrecognised component name falls back to the table name. For example, "IndexName"
		/// yields GetTableName().
		/// </summary>
		protected internal override string GetComponentValue(IndexInfo a, string c) {
			string d;
			if (StringUtil2.qD("CatalogName", c)) {
				d = a.GetCatalogName();
			} else if (StringUtil2.qD("SchemaName", c)) {
				d = a.GetSchemaName();
			} else if (StringUtil2.qD("TableName", c)) {
				d = a.GetTableName();
			} else if (StringUtil2.qD("ColumnName", c)) {
				d = a.GetColumnName();
			} else {
				d = a.GetTableName();
			}
			return d;
		}

		protected internal override string GetDefaultKey(IndexInfo a) {
			string c = null;
			return c;
		}
	}
}
