/*
 * Decides whether a parsed SQL query can be run in full, in part or not at all, based on
 * capability flags read from the connection. SetConnection must be called first, because it fills
 * the flags through LoadCapabilities. CanExecute then resets the per-query state and walks the
 * statement's columns, tables, joins, criteria, grouping, having, ordering, limit and offset. Each
 * unsupported part sets the result level and is recorded under its OperationRank. That state lives
 * in shared fields, so evaluation runs under a lock.
 */
using System;
using EvdeFen.Sql;

namespace Licensing {
	internal class QueryEvaluator
		: IQueryEvaluation {
		private const int QueryCommandType = 1;

		protected bool CountAllowed;
		protected bool AvgAllowed;
		protected bool MaxAllowed;
		protected bool MinAllowed;
		protected bool SumAllowed;
		protected bool CountDistinctAllowed;
		protected bool StdevAllowed;
		protected bool StdevpAllowed;
		protected bool VarAllowed;
		protected bool VarpAllowed;
		protected bool LeftJoinAllowed;
		protected bool RightJoinAllowed;
		protected bool FullJoinAllowed;
		protected bool InnerJoinAllowed;
		protected bool CrossJoinAllowed;
		protected bool NaturalJoinAllowed;
		protected bool CommaJoinAllowed;
		protected bool SubqueriesAllowed;
		protected bool HavingAllowed;
		protected bool OrderByAllowed;
		protected bool GroupByAllowed;
		protected bool LimitAllowed;
		protected bool OffsetAllowed;
		protected bool NestedTablesAllowed;
		protected string CriteriaCapability;
		protected IDataConnection Connection;
		protected SQLQuery CurrentQuery;
		private QueryResult result;
		private ItemList<object> unsupportedItems;
		/// <summary>
		/// Maps each OperationRank that had an issue to the items recorded for it. A rank can be
		/// present with an empty list when the issue had no item.
		/// </summary>
		private ColumnMap<OperationRank, ItemList<object>> issuesByRank = new ColumnMap<OperationRank, ItemList<object>>();

		public static string FullCapability = "Full";
		public static string PartialCapability = "Partial";
		public static string NoFormulaCapability = "NoFormula";
		/// <summary>
		/// Recorded under Where in place of an expression when criteria are handled only partially.
		/// </summary>
		public static object CriteriaMarker = new object();

		public IQueryEvaluationResult CanExecute(SQLQuery g) {
			IQueryEvaluationResult l;

			// EvaluateQuery overwrites the instance fields that the checks share, so concurrent
			// calls on one evaluator are serialised here.
			lock (this) {
				l = EvaluateQuery(g);
				return l;
			}
		}

		public void SetConnection(IDataConnection g) {
			Connection = (HiveConnection)g;
			LoadCapabilities();
		}

		public IDataConnection GetConnection() {
			IDataConnection g = Connection;
			return g;
		}

		/// <summary>
		/// Each side of a union is evaluated recursively into the same result and issue map, so
		/// issues from both sides build up together. Problems with tables, joins, unions and SELECT
		/// INTO are reported as None, while columns, criteria, grouping, having, ordering, limit
		/// and offset are reported as Partial.
		/// </summary>
		protected internal virtual
		IQueryEvaluationResult EvaluateStatement(SqlQueryStatement g) {
			if (g is SqlSelectUnionStatement) {
				result.q(ResultInfo.None);
				SqlSelectUnionStatement l = (SqlSelectUnionStatement)g;
				EvaluateStatement(l.GetLeft());
				EvaluateStatement(l.GetRight());
				RecordIssue(null, OperationRank.Union);
			} else if (g is SqlSelectIntoStatement) {
				result.q(ResultInfo.None);
				this.RecordIssue(null, OperationRank.None);
			}
			// The recorded item is the column itself, so callers get back the exact nodes that
			// could not be evaluated.
			foreach (SqlColumn m in g.GetColumns()) {
				if (!CanEvaluateColumn(m)) {
					result.q(ResultInfo.Partial);
					this.RecordIssue(m, OperationRank.SelectListItem);
				}
			}
			// A SELECT may list several tables, and any other statement is checked through its
			// single table.
			if (g is SqlSelectStatement) {
				foreach (SqlTable w in ((SqlSelectStatement)g).GetTables()) {
					if (!CanEvaluateTable(w)) {
						result.q(ResultInfo.None);
						this.RecordIssue(w, OperationRank.SubSelect);
					}
				}
			} else if (!CanEvaluateTable(g.GetTable())) {
				result.q(ResultInfo.None);
				this.RecordIssue(g.GetTable(), OperationRank.SubSelect);
			}
			SqlCollection<SqlJoin> x = g.GetJoins();
			if (x != null) {
				foreach (SqlJoin aa in x) {
					if (!CanEvaluateJoin(aa)) {
						result.q(ResultInfo.None);
						this.RecordIssue(aa, OperationRank.Join);
					}
				}
			}
			// Listing more than one table in FROM is treated as a comma join. If comma joins are
			// not allowed, the whole table collection is recorded as a single item.
			if (g is SqlSelectStatement) {
				SqlCollection<SqlTable> ab = ((SqlSelectStatement)g).GetTables();
				if (ab != null && ab.Size() > 1 && !CommaJoinAllowed) {
					result.q(ResultInfo.None);
					this.RecordIssue(ab, OperationRank.Join);
				}
			}
			if (g.GetCriteria() != null) {
				// Under the Partial setting the WHERE clause always counts as partial, and
				// CriteriaMarker is recorded instead of the expression.
				if (StringUtil2.qD(PartialCapability, CriteriaCapability)) {
					result.q(ResultInfo.Partial);
					this.RecordIssue(CriteriaMarker, OperationRank.Where);
					CanEvaluateExpression(g.GetCriteria());
				} else if (!CanEvaluateExpression(g.GetCriteria())) {
					result.q(ResultInfo.Partial);
					this.RecordIssue(null, OperationRank.Where);
				}
			}
			if (g.GetGroupBy() != null) {
				foreach (SqlExpression ae in g.GetGroupBy()) {
					if (!CanEvaluateGroupBy(ae)) {
						result.q(ResultInfo.Partial);
						this.RecordIssue(ae, OperationRank.Grouping);
					}
				}
			}
			if (g is SqlSelectStatement && ((SqlSelectStatement)g).GetHavingClause() != null) {
				if (!CanEvaluateHaving(((SqlSelectStatement)g).GetHavingClause())) {
					result.q(ResultInfo.Partial);
					this.RecordIssue(null, OperationRank.Having);
				}
			}
			if (g.GetOrderBy() != null) {
				foreach (SqlOrderSpec ag in g.GetOrderBy()) {
					if (!CanEvaluateOrderBy(ag)) {
						result.q(ResultInfo.Partial);
						this.RecordIssue(ag, OperationRank.OrderBy);
					}
				}
			}
			if (g.GetLimitExpr() != null && !CanEvaluateLimit(g.GetLimitExpr())) {
				result.q(ResultInfo.Partial);
				this.RecordIssue(g.GetLimitExpr(), OperationRank.Limit);
			}
			if (g.GetOffsetExpr() != null && !CanEvaluateOffset(g.GetOffsetExpr())) {
				result.q(ResultInfo.Partial);
				this.RecordIssue(g.GetOffsetExpr(), OperationRank.Offset);
			}
			// Unsupported items and the issue map are attached to the result only when it is
			// Partial or None.
			if (result.GetResultInfo() == ResultInfo.Partial || result.GetResultInfo() == ResultInfo.None) {
				result.d(unsupportedItems);
				result.u(issuesByRank);
			}
			IQueryEvaluationResult ah = result;
			return ah;
		}

		/// <summary>
		/// Join types not listed here are rejected.
		/// </summary>
		protected internal virtual bool CanEvaluateJoin(SqlJoin g) {
			bool l;
			switch (g.GetJoinType()) {
				case JoinType.LEFT: {
						l = LeftJoinAllowed;
						break;
					}
				case JoinType.RIGHT: {
						l = RightJoinAllowed;
						break;
					}
				case JoinType.FULL: {
						l = FullJoinAllowed;
						break;
					}
				case JoinType.INNER: {
						l = InnerJoinAllowed;
						break;
					}
				case JoinType.CROSS: {
						l = CrossJoinAllowed;
						break;
					}
				case JoinType.NATURAL: {
						l = NaturalJoinAllowed;
						break;
					}
				case JoinType.COMMA: {
						l = CommaJoinAllowed;
						break;
					}
				default: {
						l = false;
						break;
					}
			}
			return l;
		}

		/// <summary>
		/// A formula column first passes the aggregate checks by name. It must then, when a
		/// connection and resolver exist, resolve to a registered function that is not a
		/// StandardFunction. Finally every nested formula parameter must pass the same test.
		/// Constant, operation and unknown column kinds are always rejected.
		/// </summary>
		protected internal virtual bool CanEvaluateColumn(SqlColumn g) {
			bool ae;
			if (g is SqlFormulaColumn) {
				String l = g.GetColumnName();
				// COUNT and COUNT_BIG share one flag.
				if (!CountAllowed && (StringUtil2.qD("COUNT", l) || StringUtil2.qD("COUNT_BIG", l))) {
					ae = false;
				} else if (!AvgAllowed && StringUtil2.qD("AVG", l)) {
					ae = false;
				} else if (!MaxAllowed && StringUtil2.qD("MAX", l)) {
					ae = false;
				} else if (!MinAllowed && StringUtil2.qD("MIN", l)) {
					ae = false;
				} else if (!SumAllowed && StringUtil2.qD("SUM", l)) {
					ae = false;
				} else if (!CountDistinctAllowed && StringUtil2.qD("COUNT_DISTINCT", l)) {
					ae = false;
				} else if (!StdevAllowed && StringUtil2.qD("STDEV", l)) {
					ae = false;
				} else if (!StdevpAllowed && StringUtil2.qD("STDEVP", l)) {
					ae = false;
				} else if (!VarAllowed && StringUtil2.qD("VAR", l)) {
					ae = false;
				} else if (!VarpAllowed && StringUtil2.qD("VARP", l)) {
					ae = false;
				} else {
					if (Connection != null) {
						IFunctionResolver w = Connection.GetFunctionResolver(CurrentQuery.GetQuery().GetStatement());
						if (w != null) {
							IFunction x = null;
							// A failed lookup is treated the same as an unregistered function.
							try {
								x = w.GetRegisteredFunction(g.GetColumnName(), 2);
							}
							catch (Exception) {
								x = null;
							}
							if (x == null || x is StandardFunction) {
								return false;
							}
						}
					}
					// Only nested formula parameters are checked, and other parameter kinds are
					// accepted as they are.
					foreach (SqlExpression aa in ((SqlFormulaColumn)g).GetParameters()) {
						if (aa is SqlFormulaColumn && !CanEvaluateColumn((SqlColumn)aa)) {
							return false;
						}
					}
					ae = true;
				}
			} else if (g is SqlSubQueryColumn) {
				ae = SubqueriesAllowed;
			} else if (g is SqlGeneralColumn) {
				ae = true;
			} else if (g is SqlConstantColumn) {
				ae = false;
			} else if (g is SqlOperationColumn) {
				ae = false;
			} else {
				ae = false;
			}
			return ae;
		}

		/// <summary>
		/// A table is rejected when it is a nested query and nested tables are not allowed, or when
		/// it is a function-valued table. For example, a nested query table passes only when
		/// NestedTablesAllowed is true.
		/// </summary>
		protected internal virtual bool CanEvaluateTable(SqlTable g) {
			bool l;
			bool ae = !(NestedTablesAllowed || !g.IsNestedQueryTable());
			if (ae) {
				l = false;
			} else {
				ae = g.IsFunctionValueTable();
				if (ae) {
					l = false;
				} else {
					l = true;
				}
			}
			return l;
		}

		/// <summary>
		/// AND/OR-style conditions need both sides to pass, and NOT passes its inner condition
		/// through. Criteria are checked further only under the NoFormula setting, and any other
		/// expression kind is accepted.
		/// </summary>
		protected internal virtual bool CanEvaluateExpression(SqlExpression g) {
			bool ae;
			if (g is SqlCondition) {
				SqlCondition l = (SqlCondition)g;
				bool m = CanEvaluateExpression(l.GetLeft());
				bool w = CanEvaluateExpression(l.GetRight());
				if (m && w) {
					ae = true;
				} else {
					ae = false;
				}
			} else if (g is SqlConditionNot) {
				ae = CanEvaluateExpression(((SqlConditionNot)g).GetCondition());
			} else if (g is SqlConditionExists) {
				ae = SubqueriesAllowed;
			} else if (g is SqlConditionInSelect) {
				// A nested table on the right of IN fails before the subquery flag is even
				// considered.
				if (!NestedTablesAllowed && ((SqlConditionInSelect)g).GetRightQuery().GetTable().IsNestedQueryTable()) {
					ae = false;
				} else {
					ae = SubqueriesAllowed;
				}
			} else if (g is SqlCriteria) {
				if (StringUtil2.qD(NoFormulaCapability, CriteriaCapability)) {
					SqlCriteria x = (SqlCriteria)g;
					bool m = CanEvaluateFormula(x.GetLeft());
					bool w = CanEvaluateFormula(x.GetRight());
					if (m && w) {
						ae = true;
					} else {
						ae = false;
					}
				} else {
					ae = true;
				}
			} else {
				ae = true;
			}
			return ae;
		}

		/// <summary>
		/// Same resolver rule as CanEvaluateColumn. Here, non-formula parameters are checked with
		/// CanEvaluateExpression, so subqueries inside a formula are gated by SubqueriesAllowed.
		/// </summary>
		protected internal virtual bool CanEvaluateFormula(SqlExpression g) {
			bool ae;
			if (g is SqlFormulaColumn) {
				SqlFormulaColumn l = (SqlFormulaColumn)g;
				if (Connection != null) {
					IFunctionResolver m = Connection.GetFunctionResolver(CurrentQuery.GetQuery().GetStatement());
					if (m != null) {
						IFunction w = null;
						try {
							w = m.GetRegisteredFunction(l.GetColumnName(), 2);
						}
						catch (Exception) {
							w = null;
						}
						if (w == null || w is StandardFunction) {
							return false;
						}
					}
				}
				foreach (SqlExpression aa in l.GetParameters()) {
					if (aa is SqlFormulaColumn ? !CanEvaluateFormula(aa) : !CanEvaluateExpression(aa)) {
						return false;
					}
				}
				ae = true;
			} else if (g is SqlSubQueryExpression) {
				ae = SubqueriesAllowed;
			} else {
				ae = true;
			}
			return ae;
		}

		protected internal virtual bool CanEvaluateHaving(SqlConditionNode g) {
			bool l;
			if (g != null) {
				if (!HavingAllowed) {
					l = false;
				} else {
					l = CanEvaluateExpression(g);
				}
			} else {
				l = true;
			}
			return l;
		}

		protected internal virtual bool CanEvaluateOrderBy(SqlOrderSpec g) {
			bool l = OrderByAllowed;
			return l;
		}

		protected internal virtual bool CanEvaluateGroupBy(SqlExpression g) {
			bool l = GroupByAllowed;
			return l;
		}

		protected internal virtual bool CanEvaluateLimit(SqlExpression g) {
			bool l = LimitAllowed;
			return l;
		}

		protected internal virtual bool CanEvaluateOffset(SqlExpression g) {
			// An offset that evaluates to a negative integer is accepted regardless of
			// OffsetAllowed. For example, -1 passes, while 10 depends on the flag. Conversion
			// failures fall through to the flag.
			if (g != null && g.IsEvaluatable()) {
				SqlValue l = g.Evaluate();
				try {
					int m = l.GetValueAsInt(-1);
					if (m < 0) {
						return true;
					}
				}
				catch (Exception) {
				}
			}
			return OffsetAllowed;
		}

		/// <summary>
		/// Options are read only from a HiveConnection. Any other connection makes every capability
		/// false.
		/// </summary>
		protected internal virtual bool HasOption(string g) {
			bool l;
			if (Connection is HiveConnection) {
				l = ((HiveConnection)Connection).IsReservedProperty(g);
			} else {
				l = false;
			}
			return l;
		}

		protected internal virtual string[] GetCapabilities() {
			string[] g = ProviderInfo.GetOperators();
			return g;
		}

		/// <summary>
		/// The rank entry is created even when the item is null, so the map can show the kind of
		/// issue without an item.
		/// </summary>
		protected internal void RecordIssue(Object g, OperationRank l) {
			ItemList<Object> m;
			if (!issuesByRank.ContainsKey(l)) {
				m = new ItemList<Object>();
				issuesByRank.X(l, m);
			} else {
				m = issuesByRank.h(l);
			}
			if (g != null) {
				m.Add(g);
				AddUnsupportedItem(g);
			}
		}

		protected internal void AddUnsupportedItem(Object g) {
			if (unsupportedItems == null) {
				unsupportedItems = new ItemList<Object>();
			}
			unsupportedItems.Add(g);
		}

		/// <summary>
		/// Only the query command type is analysed, and other command types are reported as
		/// Complete. A query with no statement is None, and one with a statement but no SELECT is
		/// Complete.
		/// </summary>
		private IQueryEvaluationResult EvaluateQuery(SQLQuery g) {
			CurrentQuery = g;
			result = new QueryResult(ResultInfo.Complete);
			unsupportedItems = null;
			issuesByRank = new ColumnMap<OperationRank, ItemList<object>>();
			if (g.GetCommandType() == QueryCommandType) {
				SqlParser l = g.GetQuery();
				if (l.GetStatement() == null) {
					IQueryEvaluationResult m = new QueryResult(ResultInfo.None);
					return m;
				}
				if (l.GetSelect() != null) {
					IQueryEvaluationResult w = EvaluateStatement(l.GetSelect());
					return w;
				}
			}
			return new QueryResult(ResultInfo.Complete);
		}

		/// <summary>
		/// The "aggs" option turns on every aggregate except count distinct. The "joins" option
		/// turns on every join type. The "outerjoins" option turns on left and right joins but not
		/// full joins.
		/// </summary>
		private void LoadCapabilities() {
			bool g = this.HasOption("aggs");
			this.CountAllowed = g || this.HasOption("count");
			AvgAllowed = g || this.HasOption("avg");
			MaxAllowed = g || this.HasOption("max");
			MinAllowed = g || this.HasOption("min");
			SumAllowed = g || this.HasOption("sum");
			this.CountDistinctAllowed = this.HasOption("countdistinct");
			this.StdevAllowed = g || this.HasOption("stdev");
			StdevpAllowed = g || this.HasOption("stdevp");
			this.VarAllowed = g || this.HasOption("var");
			VarpAllowed = g || this.HasOption("varp");
			bool l = this.HasOption("joins");
			bool m = this.HasOption("outerjoins");
			LeftJoinAllowed = l || m || this.HasOption("leftjoins");
			RightJoinAllowed = l || m || this.HasOption("rightjoins");
			FullJoinAllowed = l || this.HasOption("fulljoins");
			InnerJoinAllowed = l || this.HasOption("innerjoins");
			CrossJoinAllowed = l || this.HasOption("crossjoins");
			NaturalJoinAllowed = l || this.HasOption("natualjoins");
			CommaJoinAllowed = l || this.HasOption("commajoins");
			this.SubqueriesAllowed = this.HasOption("subqueries");
			HavingAllowed = this.HasOption("having");
			this.OrderByAllowed = this.HasOption("orderby");
			GroupByAllowed = this.HasOption("groupby");
			LimitAllowed = this.HasOption("limit");
			OffsetAllowed = this.HasOption("offset");
			NestedTablesAllowed = this.HasOption("nestedtables");
			// The criteria setting comes from the dialect configuration and defaults to Partial
			// when not configured.
			CriteriaCapability = SqlDialectRegistry.ConfigurationStore.GetConfigAsString(DbOptions.SQLCapabilityCriteria, PartialCapability);
		}
	}
}
