/*
 * Runs a query, turns its result into property-bag rows and stores them in the connection's
 * session state under the current query id and an optional "batchid" hint, then returns a
 * row-count result in place of the live result set. A fresh query id is assigned in two places: in
 * ExecuteReadOnlyQuery when no prepared statement exists, and in Prepare after TryCommit succeeds.
 * WrapResultSet then uses that id as the cache key. When the connection's offline override is set,
 * the read-only check, the statement rewrite, query-node creation and the bulk-insert check are
 * all skipped.
 */
using System;

using EvdeFen.Sql;

namespace Licensing
{
    internal class CachingQueryCommand : CommandExecutor
	{
		protected internal override IResultSet ExecuteReadOnlyQuery()
		{
            // The read-only flag only blocks this path while the offline override is off; with the
            // override set, the query runs even on a read-only connection.
            bool isReadonly = _connection.GetBooleanProperty("readonly", false) && !_connection.GetOfflineOverride();
			if (isReadonly)
			{
                throw Localizer.CreateException("ExecuteException", "The read-only data source supports only SELECT queries.");
			}

			IDataAccess da = _connection.GetDataAccess();
			IResultSet rs0;
            // A statement prepared earlier is reused as is; otherwise the raw query is wrapped in
            // a new SQLQuery and gets a fresh id, which WrapResultSet later uses as the cache key.
            if (_stmt != null)
            {
                rs0 = da.ExecuteQuery(_stmt, _queryParameters, _maxRows);
            }
            else
            {
                _queryId = AssignNewId();
                SQLQuery sq = new SQLQuery(_query, _type, null, GetQueryContext());
                rs0 = da.ExecuteQuery(sq, _queryParameters, _maxRows);
            }

			try
			{
				PrepareCache();
				return rs0;
			}
			catch (Exception ex) {
				// If PrepareCache throws, the already-open result set is closed before the
				// exception propagates, and a failure while closing is swallowed so that the
				// original exception is the one rethrown.
				if (rs0 != null) {
					try {
						rs0.Close();
					} catch(Exception e) {}
				}
				throw ex;
			}
		}

		protected internal override void Prepare()
		{
			// Under the offline override no query nodes are built and no id is assigned, so
			// _queryId keeps its previous value.
			if (!_connection.GetOfflineOverride())
			{
				CreateQueryNodes();
				if (TryCommit())
				{
					_queryId = AssignNewId();
				}
			}
		}

        protected internal override void ValidateBatch()
        {
            base.ValidateBatch();

			if (!_connection.GetOfflineOverride())
			{
				// Only INSERT ... SELECT batches are rejected here, and only when the connection
				// does not reserve the "bulkinsert" property.
				if (HasBulkInsertSelect() && !SupportsBulkInsert())
				{
					throw Localizer.CreateException("", Localizer.Translate("Batch operations are not supported."));
				}
			}
		}

        protected internal override IResultSet WrapResultSet(IResultSet rs1)
        {
            rs1 = base.WrapResultSet(rs1);

            // Under this policy only the affected-row count survives: no rows are read or cached,
            // and the result set is closed even if reading the count throws.
            if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.UseNewResultSetPolicy, false))
            {
                int[] rowsAffected = { 0 };
                try
                {
                    rowsAffected[0] = rs1.GetRowsAffected();
                }
                finally
                {
                    rs1.Close();
                }
                return new RowCountResult(rowsAffected[0]);
            }

            // Otherwise every row is materialized and cached under the current query id and the
            // batchid hint, which is converted to a string or stays null when the hint is absent.
            ResultDecorator cache = _connection.GetSessionState();
			Object batchId0 = GetHint("batchid");
			String batchId = batchId0 != null ? batchId0.ToString() : null;

            int[] rowsAffected0 = { 0 };
            ColumnList<IPropertyBag> rows = null;
            try
            {
                rows = GetRows(rs1, rowsAffected0);
            }
            finally
            {
                // Close failures are ignored so they cannot replace an exception thrown by
                // GetRows.
                try { rs1.Close(); } catch (Exception ignore) { }
            }

			cache.AddRows(_queryId, batchId, rows, rowsAffected0[0]);

            return new RowCountResult(rows, rowsAffected0[0]);
        }

        public override bool TryCommit()
        {
            // When the rewriter reports that it changed the parsed query, SetQuery is called again
            // so that the command picks up the modified form before the base commit runs.
            if (!_connection.GetOfflineOverride() && new StatementRewriter(_connection).Modify(_query))
            {
                SetQuery(_query);
            }
            return base.TryCommit();
        }

        protected internal virtual bool HasBulkInsertSelect()
        {
            return _query != null && _query.GetInsert() != null && _query.GetInsert().GetSelect() != null;
        }

        protected internal virtual bool SupportsBulkInsert()
        {
            return _connection.IsReservedProperty("bulkinsert");
        }

		private ColumnList<IPropertyBag> GetRows(IResultSet rs, int[] rowsAffected)
		{
            // -1 means no count has been found yet. A row carrying "@isnonquery" supplies the
            // count from its "affectedrows" field, and a later such row overwrites an earlier one.
            // Without one, three plain rows give 3, and no rows at all fall back to
            // rs.GetRowsAffected().
            int affectedRows = -1;
			ColumnList<IPropertyBag> rows = null;
			ColumnList<IPropertyBag> nonQueryResults = ToDataRowList(rs);
            if (nonQueryResults != null)
            {
				foreach(IPropertyBag row in nonQueryResults) {
					if (rows == null) {
						rows = new ColumnList<IPropertyBag>();
					}
					if (row.Get("@isnonquery") != null) {
						affectedRows = Convert.ToInt32(row.Get("affectedrows"));
					}
					rows.Add(row);
				}
            }
			else
			{
				rows = null;
			}

			if (affectedRows == -1)
			{
				affectedRows = rows == null ? rs.GetRowsAffected() : rows.Count;
			}

			rowsAffected[0] = affectedRows;

			return rows;
		}

        private ColumnList<IPropertyBag> ToDataRowList(IResultSet rs)
        {
            // Paged and row-count results already hold their rows and are returned directly; any
            // other result set is read forward to its end.
            if (rs is PagedResultSet)
            {
                return ((PagedResultSet)rs).GetRows();
            }
            else if (rs is RowCountResult)
            {
                return ((RowCountResult)rs).ToDataRows();
            }

            ColumnList<IPropertyBag> nonQueryResults = null;
            while (rs.Next())
            {
                // The list is created lazily, so an empty result returns null rather than an empty
                // list, and GetRows relies on that null to fall back to the driver's count.
                if (nonQueryResults == null) {
					nonQueryResults = new ColumnList<IPropertyBag>();
                }
                IPropertyBag metaDataRow = RowFactory.Create();
                ColumnInfo[] metadata = rs.GetMetadata();
                for(int i=0;i<metadata.Length;i++)
                {
                    ColumnInfo ci = metadata[i];
                    Object objVal = rs.GetValue(ci.GetOrdinal());
                    String fieldName = ci.GetColumnName();
                    String value0 = null;
                    if (objVal != null)
                    {
                        value0 = objVal.ToString();
                    }
                    // Each value is stored as its string form, or null, under a normalized field
                    // name, so the original value types are not kept.
                    metaDataRow.Set(ExpressionUtil.NormalizeFieldName(fieldName), value0);
                }
                nonQueryResults.Add(metaDataRow);
            }

            return nonQueryResults;
        }

        private void PrepareCache()
        {
            try
            {
                // Any failure here is only logged and never propagates, so a cache problem does
                // not fail the query itself.
                JsObject jsObj = _connection.GetConnectionHelper().IgnoreThis(false);
                if (jsObj != null)
                    jsObj.Call(ExpressionUtil.EscapeName(_queryId.GetName()));
            }
            catch (Exception ex)
            {
                _connection.LogMessage(MessageFormatter.Format("Cache failed: {0}", ExpressionUtil.DescribeException(ex)), 4);
            }
        }
	}
}
