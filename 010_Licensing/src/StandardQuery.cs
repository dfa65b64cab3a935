/*
 * Runs standard statements through the connection's data access. After base preparation, data
 * statements are rewritten and their columns filtered, using schema columns when a SchemaReader is
 * in the data-access chain. Wrapped results are handed to the session state. RewriteStatement
 * checks select semantics and may expand asterisks. It also folds constant criteria, marking a
 * false criterion through avj and dropping a true one.
 */
namespace Licensing
{
    using System;
    using EvdeFen;
    using EvdeFen.Sql;

    internal class StandardQuery : ResultQueryBase
    {
        protected internal override void PrepareQuery()
        {
            base.PrepareQuery();
            IDataAccess access;

            // Applies only to select, insert, update, delete, upsert or GetDeleted statements, and
            // not under the offline override.
            if (!this.E.GetOfflineOverride() && (this.Y.GetSelect() != null ||
                                 this.Y.GetInsert() != null || this.Y.GetUpdate() != null ||
                                 this.Y.GetDelete() != null || this.Y.GetUpsert() != null ||
                                 this.Y.GetGetDeleted() != null))
            {
                new StatementRewriter(this.E).Modify(this.Y);
                access = this.E.GetDataAccess();
                ColumnInfo[] columns = null;
                // Walks the chain through GetNext and stops at the first SchemaReader. A failure
                // while reading columns leaves columns null, and ColumnFilter still runs with that
                // value.
                while (access != null)
                {
                    if (access is SchemaReader)
                    {
                        try
                        {
                            var reader = new SchemaReader(
                                this.E, null);
                            var table = this.Y.GetStatement().GetTable();
                            if (table != null)
                            {
                                columns = reader.GetColumns(
                                    table.GetCatalog(), table.GetSchema(), table.GetName());
                            }
                        }
                        catch (Exception)
                        {
                        }

                        break;
                    }

                    access = access.GetNext();
                }

                new ColumnFilter(columns).Modify(this.Y);
            }
        }

        protected internal override IResultSet WrapResultSet(IResultSet resultSet)
        {
            // The base wrapping runs first, so the session state sees the already wrapped result.
            resultSet = base.WrapResultSet(resultSet);
            ResultDecorator decorator = this.E.GetSessionState();

            decorator.V(this.avl, this.Y, resultSet);
            IResultSet result = resultSet;
            return result;
        }

        protected internal override IResultSet CreateDataResultSet()
        {
            int behavior = this.GetBehavior();
            IDataAccess access = this.E.GetDataAccess();
            IResultSet result;
            // L is executed directly when its query has the same original as Y. Otherwise a new
            // SQLQuery is built from Y and the command type.
            if (this.L != null &&
                this.L.GetQuery().GetOriginal() == this.Y.GetOriginal())
            {
                result = access.ExecuteQuery(
                    this.L, this.M, behavior);
            }
            else
            {
                SQLQuery query = new SQLQuery(
                    this.Y, this.GetCommandType(), null, null);
                result = access.ExecuteQuery(query, this.M, behavior);
            }

            return result;
        }

        public override bool RewriteStatement()
        {
            bool changed = false;
            SqlStatement statement;
            SqlParser expanded;
            SqlValue criteria;
            SqlBuilder builder;
            bool result;
            if (this.Y.GetSelect() != null)
            {
                SqlUtilities.CheckQuerySemantic(this.Y.GetSelect());
            }

            // Captured before any rewrite so that a replaced statement can be detected at the end.
            statement = this.Y.GetStatement();
            this.PR(this.Y);

            /* replace asterisk(*) column*/
            if (!(this.E.GetOfflineOverride() || SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.ExpandAsteriskColumn, false) == false ||
                  this.avl == null || ExpressionUtil.qV(this.avl.GetName())))
            {
                expanded = AsteriskExpander.o(this.Y, this);
                if (!expanded.Equals(this.Y))
                {
                    changed = true;
                    this.q(expanded);
                }
            }

            /* if criteria is constant, remove it */
            if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.AllowEvaluateCriteria, true) &&
                this.Y.GetSelect() != null &&
                this.Y.GetSelect().GetCriteria() != null &&
                this.Y.GetSelect().GetCriteria().IsEvaluatable())
            {
                criteria = this.Y.GetSelect().GetCriteria().Evaluate();
                if (criteria.GetValueType() == SqlValueType.BOOLEAN && !criteria.GetValueAsBool(true))
                {
                    // Constant false criteria set avj to 2, which BuildResultSet passes to
                    // CacheRules.F when deciding whether the request is schema-only.
                    this.avj = 2;
                }
                else if (criteria.Equals(true))
                {
                    // A criterion equal to true is removed by rebuilding the select without
                    // criteria.
                    builder = SqlBuilder.CreateBuilder();
                    builder.SetStatement(this.Y.GetSelect());
                    builder.SetCriteria(null);
                    this.q(SqlParser.Parse(builder.Build()));
                    changed = true;
                }
            }

            if (statement != this.Y.GetStatement())
            {
                changed = true;
                // A replaced statement object counts as a change, and F() is called.
                this.F();
            }

            // The base rewrite always runs, and its result is combined with the local flag by OR.
            changed |= base.RewriteStatement();
            result = changed;
            return result;
        }

        public StandardQuery()
        {
        }
    }
}
