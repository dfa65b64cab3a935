/*
 * Chooses how a query command produces its result set. PrepareQuery fixes queryMode before the
 * base preparation: 2 when the autocache property is on and the statement has no GetDeleted part,
 * otherwise 1. BuildResultSet returns an empty PagedResultSet for schema-only requests or when r
 * is set, a ComputedQuery result for table-less selects, or a cache-backed result after
 * replicating the source tables in mode 2. In all other cases it uses the subclass's
 * CreateDataResultSet. ResolveStatement expands asterisk selects and attaches column metadata when
 * it is missing.
 */
namespace Licensing
{
    using System;
    using EvdeFen;
    using EvdeFen.Sql;

    internal abstract class ResultQueryBase : CommandExecutor
    {
        protected ResultQueryBase()
        {
        }

        /// <summary>
        /// Produces the result set for the ordinary, non-cache path of BuildResultSet.
        /// </summary>
        protected internal abstract IResultSet CreateDataResultSet();

        /// <summary>
        /// 0 lets PrepareQuery choose the mode, and a non-zero value set beforehand is kept.
        /// </summary>
        public void SetQueryMode(int mode)
        {
            this.queryMode = mode;
        }

        /// <summary>
        /// Checks apply only when bit value 2 of tt() is set: error 240 when E is null, and 201
        /// when E is not connected.
        /// </summary>
        protected internal override void ValidateConnection()
        {
            if ((this.tt() & 2) > 0)
            {
                if (this.E == null)
                {
                    throw ErrorFactory2.i(240);
                }

                if (!this.E.IsConnected())
                {
                    throw ErrorFactory2.i(201);
                }
            }
        }

        protected internal override void PrepareQuery()
        {
            if (this.queryMode == 0)
            {
                if (this.Y.GetGetDeleted() == null && this.E.GetBooleanProperty("autocache", false))
                {
                    this.queryMode = 2;
                }
                else
                {
                    this.queryMode = 1;
                }
            }

            if (this.Y.GetSelect() != null && this.Y.GetSelect().GetColumns() != null)
            {
                Bo.s(this.Y.GetSelect().GetColumns());
            }

            // Under the offline override, the base preparation is skipped.
            if (!this.E.GetOfflineOverride())
            {
                base.PrepareQuery();
            }
        }

        protected internal override IResultSet BuildResultSet()
        {
            // avj decides whether this is a schema-only request, and StandardQuery sets it to 2
            // for a constant false criterion.
            bool schemaOnly = CacheRules.F(this.avj);
            SqlParser parser;
            SqlCollection<SqlTable> tables;
            TableCollector collector;
            SqlParser original;
            ParserOptions options;
            int tableCount;
            RenameMap<string, string> renames;
            ColumnTracker tracker;
            SqlTable table;
            ColumnCollection columns;
            int columnCount;
            ColumnInfo column;
            string alias;
            string key;
            SortBuilder sorter;
            IResultSet cached;
            SqlParser resolved;
            IResultSet result;
            // A schema-only request without dialect support gets an empty PagedResultSet bound to
            // the resolved statement instead of running a query.
            if (schemaOnly && !SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.SupportSchemaOnlyQuery, false))
            {
                parser = this.GetParser();
                result = new PagedResultSet(new ColumnList<IPropertyBag>(), parser.GetStatement(), this.E, this);
            }
            else if (this.r)
            {
                parser = this.GetParser();
                result = new PagedResultSet(new ColumnList<IPropertyBag>(), parser.GetStatement(), this.E, this);
            }
            else if (!(this.E.GetOfflineOverride() || SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.SupportNoTableQuery, false) || this.Y.GetSelect() == null || !this.Y.GetSelect().GetTableName().Equals(string.Empty)))
            {
                // A select with an empty table name, when neither the offline override nor dialect
                // no-table support applies, is evaluated by ComputedQuery.
                result = new ComputedQuery(this.E, null).o(this.Y);
            }
            else if (!schemaOnly && this.queryMode == 2)
            {
                // Cache path: the source tables are replicated first. Then every column of each
                // table is registered in renames and tracker with an alias, the original statement
                // is rewritten with them, and the collector runs against cache access.
                tables = SqlUtilities.GetSourceTables(this.Y.GetStatement());
                this.ReplicateTables(tables);
                collector = new TableCollector();
                original = SqlParser.Parse(this.Y.GetOriginal());
                options = ParserOptions.o(this.E.BuildConnectionString(false), null, null);
                tableCount = tables.Size();
                renames = new RenameMap<string, string>();
                tracker = new ColumnTracker();
                for (int t = 0; t < tableCount; t++)
                {
                    table = tables.Get(t);
                    columns = MetadataReader.a((IDataConnection)this.E, table.GetCatalog(), table.GetSchema(), table.GetName());
                    columnCount = columns.r();
                    for (int i = 0; i < columnCount; i++)
                    {
                        column = ((ListBase<ColumnInfo>)columns).l(i);
                        alias = ColumnResolver.l(renames, table, column.GetColumnName(), options.L,
                            !options.bfh);
                        // For table full name S.T and column C, the key is ExpressionUtil.qA of
                        // "S.T[C]".
                        key = ExpressionUtil.qA(table.GetFullName() + "[" +
                                column.GetColumnName() + "]");
                        renames.X(key, alias);
                        tracker.a(table.GetCatalog(), table.GetSchema(),
                            table.GetName(), column.GetColumnName());
                        tracker.w(table.GetCatalog(), table.GetSchema(), table.GetName(),
                            column.GetColumnName(), alias);
                    }
                }

                tracker.Modify(original);
                sorter = new SortBuilder();
                sorter.X(1);
                sorter.Modify(original);
                ((CommandExecutor)collector).h(this.E);
                collector.PQ(original);
                collector.V(1);
                collector.tP();
                collector.h(this.E.CreateCacheAccess(false));
                cached = collector.Pv(base.M);
                resolved = this.ResolveStatement("FullFunction");
                // The cached result is wrapped with the statement resolved in FullFunction mode.
                result = new ResultSetWrapper(cached, resolved.GetStatement(), this.E);
            }
            else
            {
                result = this.CreateDataResultSet();
            }

            return result;
        }

        public override void PR(SqlParser parser)
        {
            base.PR(parser);
        }

        /// <summary>
        /// Builds a replicate statement over the given tables and runs it as a ReplicateQuery on E.
        /// CacheTolerance defaults to 600, and bff and j are taken from E's connection helper when
        /// ExpressionUtil.qV returns true for them.
        /// </summary>
        private void ReplicateTables(SqlCollection<SqlTable> tables)
        {
            SqlBuilder builder = SqlBuilder.CreateBuilder();
            SqlReplicateStatement statement = new SqlReplicateStatement((Dialect)null);
            statement.SetIncludedTables(tables);
            builder.SetStatement(statement);
            ReplicateQuery query = new ReplicateQuery();
            query.h(this.E);
            query.PQ(SqlParser.Parse(builder.Build()));
            query.V(1);
            query.tP();
            query.bcj = this.E.GetIntegerProperty("CacheTolerance", 600);
            if (ExpressionUtil.qV(query.Q.bff))
            {
                query.Q.bff = this.E.GetConnectionHelper().d();
            }

            if (ExpressionUtil.qV(query.Q.j))
            {
                query.Q.j = this.E.GetConnectionHelper().Y();
            }

            query.Pv(new QueryParameterCollection());
        }

        protected internal SqlParser GetParser()
        {
            SqlParser parser = this.ResolveStatement(null);
            return parser;
        }

        /// <summary>
        /// Calls tc() first and uses AsteriskExpander's parser for asterisk selects. The column
        /// list checked is taken from Y before expansion. When its first column has no metadata, a
        /// ColumnMetadataVisitor runs over the chosen parser's statement with avl's table, or a
        /// table with an empty name. The mode is passed to the ColumnBinder.
        /// </summary>
        protected internal SqlParser ResolveStatement(string mode)
        {
            this.tc();
            SqlParser parser = this.Y;
            SqlCollection<SqlColumn> columns = this.Y.GetStatement().GetColumns();
            SqlTable table;
            ColumnBinder binder;
            ColumnMetadataVisitor visitor;
            SqlParser result;
            if (this.Y.GetSelect() != null && this.Y.GetSelect().IsAsteriskQuery())
            {
                parser = AsteriskExpander.o(this.Y, this);
            }

            if (columns.Size() > 0 && columns.Get(0).GetMetadata() == null)
            {
                table = this.avl;
                if (table == null)
                {
                    table = new SqlTable(string.Empty);
                }

                if (table != null && table.GetName() != null)
                {
                    binder = new ColumnBinder(this.E);
                    binder.d(mode);
                    binder.Y(this.Y, this.avm);
                    visitor = new ColumnMetadataVisitor(this.E, binder, table.GetCatalog(), table.GetSchema(), table.GetName(), this.avm);
                    parser.GetStatement().Accept(visitor);
                }
            }

            result = parser;
            return result;
        }

        /// <summary>
        /// 0 means not yet chosen. BuildResultSet treats 2 as the cache path and any other value as
        /// the ordinary path.
        /// </summary>
        protected internal int queryMode = 0;
    }
}
