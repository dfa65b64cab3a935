using System;
using EvdeFen.Sql;
namespace Licensing
{
    //	***********
    //	*	Class *
    //	***********
    /// <summary>
    /// This class holds a parser together with its query parameters.  
    /// </summary>
    internal sealed class QueryContext : Object
    {
        //	*	Public	*//
        public EvdeFen.Sql.SqlParser Parser;
        public QueryParameterCollection Parameters = new QueryParameterCollection();
        public QueryContext(SqlParser parser, QueryParameterCollection parameters)
        {
            this.Parser = parser;
            // The passed collection replaces the one from the field initializer, so a null
            // argument leaves Parameters null.
            this.Parameters = parameters;
        }
    }
    //	***********
    //	*	Class *
    //	***********
    /// <summary>
    /// This class builds HiveQL strings from SQL statements.
    /// </summary>
    internal class HiveSqlBuilder : SqlBuilder
    {
        //	*	Private	*//
        private HiveSqlGenerator generator;
        //	*	Public	*//
        public static RebuildOptions DefaultBuildOptions = new RebuildOptions("`{0}`", "@{0}", true, false, false, false, false);
        //	*	Constructors	*//
        public HiveSqlBuilder() : base(null)
        {
            // The generator takes this builder, so it is created first and then installed as the
            // builder core before the build options are applied.
            generator = new HiveSqlGenerator(this);
            SetBuilderCore(generator);
            SetBuildOptions(DefaultBuildOptions);
        }
        //	*	Public function(s)	*//
        public override SqlBuilder Clone()
        {
            // Nothing is copied. The clone gets its own generator and an empty alias registry, so
            // aliases generated so far are not carried over.
            SqlBuilder builder = new HiveSqlBuilder();

            return builder;
        }
        public virtual string GetDialect()
        {
            string s = "HiveQL";
            return s;
        }
        /// <summary>
        /// Gets the alias registry of the generator.    
        /// </summary>
        public AliasRegistry GetBuilder()
        {
            AliasRegistry registry = generator.GetAliasRegistry();
            return registry;
        }
        /// <summary>
        /// Builds the list of the given columns.    
        /// </summary>
        public string BuildColumnList(SqlCollection<SqlColumn> columns)
        {
            string result = generator.mN(columns);
            return result;
        }
    }
    //	***********
    //	*	Class *
    //	***********
    /// <summary>
    /// This class generates HiveQL strings from SQL statements.
    /// </summary>
    internal sealed class HiveSqlGenerator : SqlWriterBase
    {
        //	*	Private	*//
        private AliasRegistry aliasRegistry = null;
        //	*	Constructors	*//
        public HiveSqlGenerator(SqlBuilder builder) : base(builder)
        {
            mO(HiveSqlBuilder.DefaultBuildOptions);
            // Each generator owns one registry. Aliases from two builders never mix.
            aliasRegistry = new AliasRegistry();
        }
        //	*	Public function(s)	*//
        /// <summary>
        /// Gets the alias registry.    
        /// </summary>
        public AliasRegistry GetAliasRegistry()
        {
            AliasRegistry registry = aliasRegistry;
            return registry;
        }
        /// <summary>
        /// Gets the aliased table name.    
        /// </summary>
        /// <param name="aliasedTable">Table to be build the name of.</param>
        public override string FormatTableName(SqlTable aliasedTable)
        {
            // Only SELECT statements get a generated table alias. Any other statement gets an
            // empty string.
            if (G is SqlSelectStatement)
            {
                CharBuffer sb;
                sb = new CharBuffer();
                string alias;
                alias = aliasRegistry.GenerateAlias(aliasedTable);
                string name = SqlWriterBase.o(alias, b());
                sb.cw(IdentifierQuoter.QuoteIdentifierWithDot(name));
                return sb.ToString();
            }
            else
            {
                // The empty result means FormatColumnReference writes no table prefix and no dot,
                // so column references outside a SELECT stay unqualified.
                return "";
            }
        }
        /// <summary>
        /// Returns the specified table as an alias.
        /// </summary>
        /// <param name="aliasedTable">Table to be build the name of.</param>
        protected internal override string FormatTableWithAlias(SqlTable aliasedTable)
        {
            CharBuffer sb;
            sb = new CharBuffer();
            sb.cw(base.FormatTableWithAlias(aliasedTable));
            // A table without its own alias gets a space and the generated alias appended. One
            // that has an alias is left as the base class wrote it.
            if (!aliasedTable.HasAlias())
                sb.cw(" ").cw(this.FormatTableName(aliasedTable));
            return sb.ToString();
        }
        /// <summary>
        /// Returns the proper name of a table.   
        /// </summary>
        /// <param name="table">Table name to be return.</param>
        public override string FormatQualifiedTableName(SqlTable table)
        {
            CharBuffer sb;
            sb = new CharBuffer();
            string s;
            if (table.GetSchema() != null)
            {
                if (sb.b() > 0) sb.cw(".");
                s = SqlWriterBase.o(table.GetSchema(), b());
                sb.cw(IdentifierQuoter.QuoteIdentifierWithDot(s));
            }
            // A null or empty name is left out, so a table with only a schema yields the quoted
            // schema alone.
            if (table.GetName() != null && table.GetName() != "")
            {
                if (sb.b() > 0) sb.cw(".");
                s = SqlWriterBase.o(table.GetName(), b());
                sb.cw(IdentifierQuoter.QuoteIdentifierWithDot(s));
            }
            return sb.ToString();
        }
        /// <summary>
        /// Returns a list of column names delimited by commas.   
        /// </summary>
        /// <param name="columns">Collection of columns to be writen.</param>
        public override string FormatColumns(SqlCollection<SqlColumn> columns)
        {
            CharBuffer sb;
            sb = new CharBuffer();
            // A null collection yields an empty string rather than throwing.
            if (columns != null)
                foreach (SqlColumn c in columns)
                {
                    if (sb.b() > 0) sb.cw(", ");
                    sb.cw(mQ(c));
                }
            return sb.ToString();
        }
        /// <summary>
        /// Returns a column name formatted with the proper backquote marks according to the BuildOptions.    
        /// </summary>
        /// <param name="column">The column to return as a string.</param>
        public override string FormatColumnReference(SqlGeneralColumn column)
        {
            CharBuffer sb;
            sb = new CharBuffer();
            SqlTable SqlTable;
            SqlTable = column.GetTable();
            if (SqlTable != null)
                sb.cw(this.FormatTableName(SqlTable));
            // The dot is added only after a table prefix has been written.
            if (sb.b() > 0) sb.cw(".");
            string s;
            s = SqlWriterBase.o(column.GetColumnName(), b());
            sb.cw(IdentifierQuoter.QuoteIdentifierWithDot(s));
            // Only columns bound to a table and without their own alias are registered. The
            // formatted reference maps to the bare column name.
            if (SqlTable != null && !column.HasAlias())
                aliasRegistry.RegisterColumnAlias(ExpressionUtil.jc(sb.ToString(), "`", ""), column.GetColumnName());
            return sb.ToString();
        }
        /// <summary>
        /// Builds an SQL insert statement for the current statement.    
        /// </summary>
        public override string BuildInsertSql()
        {
            CharBuffer sb;
            sb = new CharBuffer();
            // The current statement must be a SqlXsertStatement, or the cast throws
            // InvalidCastException.
            string q = ((SqlXsertStatement)G).GetVerb();
            sb.cw(q).cw(" INTO TABLE ");
            if (bee.b() > 0)
                sb.cw(bee.ToString());
            // Only the first non-empty source is written, checked in this order: n, then j, then
            // the ben flag. With none of them the statement ends after the table.
            if (n != null && n.b() > 0)
                sb.cw(" VALUES (").cw(n.ToString()).cw(")");
            else if (this.j != null && this.j.b() > 0)
                sb.cw(" ").cw(this.j);
            else if (ben)
                sb.cw(" DEFAULT VALUES");
            return sb.ToString();
        }
    }
    //	***********
    //	*	Class *
    //	***********
    /// <summary>
    /// This class parses Apache Hive statements.
    /// </summary>
    internal class HiveStatementParser : StatementParserBase
    {
        //	*	Public function(s)	*//
        /// <summary>
        /// Parses a single SQL statement.
        /// </summary>
        /// <param name="tokenizer">Tokenized SQL string to evaluate.</param>
        public override SqlStatement Parse(SqlTokenizer tokenizer)
        {
            SqlStatement F = base.Parse(tokenizer);
            return F;
        }
        public override EvdeFen.Sql.SqlColumnDefinition ParseColumnDefinition(SqlTokenizer tokenizer)
        {
            EvdeFen.Sql.SqlColumnDefinition F = null;
            return F;
        }
        public override string BuildColumnDefinition(EvdeFen.Sql.SqlColumnDefinition definition)
        {
            string F = null;
            return F;
        }
    }
    //	***********
    //	*	Class *
    //	***********
    /// <summary>
    /// This class evaluates Apache Hive queries.
    /// </summary>
    internal class HiveQueryEvaluator : QueryEvaluatorBase
    {
        //	*	Private	*//
        private SqlTable queryTable;
        //	*	Protected	*//
        protected internal override IQueryEvaluationResult ExecuteQuery(SqlQueryStatement query)
        {
            queryTable = query.GetTable();
            try
            {
                // The Partial check below runs only when qn reports the O property as false.
                // Otherwise the method returns the Complete result.
                if (!ExpressionUtil.qn(GetConnection().GetConnectionProperty(ConnectionPropertyKey.O), false))
                {
                    if (query is SqlSelectStatement)
                        if (((SqlSelectStatement)query).GetHavingClause() != null && !(("ApacheHive".ToLower()).StartsWith("spark")))
                            if (!(query.GetGroupBy() != null && query.GetGroupBy().Size() != 0))
                            {
                                W(ResultInfo.Partial);
                                J(((SqlSelectStatement)query).GetHavingClause());
                            }
                    return base.ExecuteQuery(query);
                }
            }
            catch (Exception)
            {
                //	*	do nothing	*//
            }
            // Any exception in the try block ends here with the Complete result instead of
            // propagating.
            return W(ResultInfo.Complete);
        }
        protected internal override bool CanEvaluateExpression(SqlExpression expression)
        {
            // A missing version counts as "0.13". The comparison is between strings, so "0.12"
            // sorts below "0.13" but "0.9" does not.
            if (ExpressionUtil.qf(ConnectionInfo2.GetConnectionProperty("_serverversion"), "0.13").CompareTo("0.13") < 0 )
            {
                // Below that version, EXISTS and IN-subquery conditions are reported as not
                // evaluable by the server.
                if (expression is SqlConditionExists)
                {
                    J(expression);
                    return false;
                }
                else if (expression is SqlConditionInSelect)
                {
                    J(expression);
                    return false;
                }
            }
            return base.CanEvaluateExpression(expression);
        }

        //	*	Public	*//
        /// <summary>
        /// Default constructor
        /// </summary>
        public HiveQueryEvaluator()
        {
        }
    }
}
