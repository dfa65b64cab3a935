/*
 * Sets up, once per process, shared database options, a table of server-side SQL function names
 * and a custom SQL builder for the "MySQLNoOffset" dialect. The static constructor fills
 * OptionBuilder with flags and capability lists, then calls RegisterFunctions to fill FunctionMap.
 * It then walks that map so that every key goes into the ServerSideFunctions list, while only
 * SqlFunction values are passed to FunctionRegistry. It ends by naming the dialect and registering
 * the matching builder. CreateDataAccess is separate: it builds a layered data access object
 * around a given connection.
 */
namespace Licensing
{
	using System;
	using EvdeFen.Sql;

	internal class SqlDialectRegistry
	{
		/// <summary>
		/// Public, static and mutable, so all code in the process shares and can change this one
		/// map instance.
		/// </summary>
		public static ColumnMap<string, Type> TypeMap = new ColumnMap<string, Type>();

		/// <summary>
		/// Starts null and nothing in this class assigns it, so any reader sees null until some
		/// other code sets it.
		/// </summary>
		public static ColumnMap<string, Type> FallbackTypeMap = null;

		/// <summary>
		/// Keys are function or operator names. Values are either a SqlFunction, which the static
		/// constructor also registers with FunctionRegistry, or a plain string, which fails that
		/// type test and only adds its name to ServerSideFunctions.
		/// </summary>
		public static ColumnMap<string, object> FunctionMap = new ColumnMap<string, object>();

		/// <summary>
		/// Reading this field from outside first runs the static constructor, so callers always see
		/// the builder after all the Config calls below.
		/// </summary>
		public static DbOptionBuilder OptionBuilder = new DbOptionBuilder();

		/// <summary>
		/// Runs once, before the first access to any static member. The field initializers have
		/// already run by then, so TypeMap, FunctionMap and OptionBuilder are non-null here. If any
		/// step throws, every later use of the type fails with TypeInitializationException.
		/// </summary>
		static SqlDialectRegistry()
		{
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.UseConnectionPooling, true);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, true);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.AllowNormalizeSQL, true);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "");
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "");
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.ExpandAsteriskColumn, true);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SourceResolvesAliases, true);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SchemaProperty, "database");
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SQLCapabilityCriteria, "Customized");
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.BatchOperationMode, "General");
			// Capabilities are passed as plain strings, so the compiler cannot catch a misspelled
			// entry.
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SqlCapabilities, new string[] {
				"ImplicitNaturalJoin",
				"TableExprWithQuery",
				"ConstantColumn",
				"Distinct",
				"CriteriaWithNot",
				"Criteria",
				"MinimizeCriteria",
				"ResolveTableAlias",
				"FixUniqueAlias",
				"CriteriaInJoin",
				"OperationExpression",
				"AppendNestedQueryTableName",
				"NestedJoin",
				"PredictTrue",
				"EquiInnerJoin"
			});
			// The evaluator is given as a Type, so no instance is created here.
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.QueryEvaluation, typeof(QueryEvaluator));
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.NonConstExpr, new string[] {
				"Server",
				"Database"
			});
			// Must run before the loop below, which sizes and fills the names array from
			// FunctionMap. The guard inside RegisterFunctions stops a second call from adding the
			// same keys again.
			RegisterFunctions();
			// The length comes from the count before iteration, and the loop writes one slot per
			// key. Example: with 3 keys, two mapped to SqlFunction and one to a string, names gets
			// 3 entries but FunctionRegistry gets 2 registrations.
			string[] names = new string[FunctionMap.Count()];
			int index = 0;
			var keys = FunctionMap.GetKeys();
			while (keys.HasNext())
			{
				// Next returns an object that is cast back to string; every key was added as a
				// string literal in RegisterFunctions.
				string text = (string)keys.Next();
				names[index] = text;
				// The value is looked up twice, once for the type test and once for the cast. A
				// string value fails the test and is not registered.
				if (FunctionMap.Get(text) is SqlFunction)
				{
					FunctionRegistry.Register((IFunction)FunctionMap.Get(text));
				}
				// The index goes up for every key, whichever branch ran, so names has no empty
				// slots when the count matches the number of keys.
				index++;
			}
			// Every key, with or without a SqlFunction, is listed as a server-side function.
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.ServerSideFunctions, names);
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.SourceResolvesFunctions, "UnregisteredFunction");
			// This name matches what MySqlNoOffsetBuilder.GetDialect returns, which ties these
			// options to the builder registered on the next line.
			OptionBuilder.Config(EvdeFen.Sql.DbOptions.Dialect, "MySQLNoOffset");
			// Registration comes last, so the builder is published only after every option above
			// has been set.
			DialectRegistrar.Register(new MySqlNoOffsetBuilder());
		}

		/// <summary>
		/// Builds a chain of wrappers around one connection: HiveDataAccess is innermost,
		/// SchemaReader wraps it, and ComputedQuery is outermost. The same connection instance is
		/// passed to every layer.
		/// </summary>
		public static IDataAccess CreateDataAccess(IDataConnection connection, DataAccessOptions options)
		{
			// Only EnhancedQuery puts a ConnectionWrapper between ComputedQuery and SchemaReader.
			// Any other option value takes the shorter chain.
			if (options == DataAccessOptions.EnhancedQuery)
			{
				return new ComputedQuery(connection, new ConnectionWrapper(connection, new SchemaReader(connection, new HiveDataAccess(connection))));
			}
			return new ComputedQuery(connection, new SchemaReader(connection, new HiveDataAccess(connection)));
		}

		/// <summary>
		/// Adds entries in alphabetical order, ending with the two operator symbols. In every entry
		/// shown, the SqlFunction name equals its map key, and new entries should keep that
		/// pairing. The method returns without change if the map already holds any entry, so it
		/// fills the map at most once, but a map that was only partly filled before the call would
		/// stay as it is.
		/// </summary>
		private static void RegisterFunctions()
		{
			// A count above zero is the only sign of an earlier fill; nothing else is checked.
			if (FunctionMap.Count() > 0)
			{
				return;
			}
			FunctionMap.Add("ABS", new SqlFunction("ABS", 8, 1, 1));
			FunctionMap.Add("ACOS", new SqlFunction("ACOS", 8, 1, 1));
			FunctionMap.Add("ADD_MONTHS", new SqlFunction("ADD_MONTHS", 16, 2, 2));
			// Entries with a string value, like this one, are counted and listed by name but are
			// never passed to FunctionRegistry.
			FunctionMap.Add("AND", "");
			FunctionMap.Add("APPROX_COUNT_DISTINCT", "");
			FunctionMap.Add("ARRAY", "");
			FunctionMap.Add("ARRAY_CONTAINS", new SqlFunction("ARRAY_CONTAINS", 3, 1, 2));
			FunctionMap.Add("ASCII", new SqlFunction("ASCII", 11, 1, 1));
			FunctionMap.Add("ASIN", new SqlFunction("ASIN", 8, 1, 1));
			FunctionMap.Add("ASSERT_TRUE", new SqlFunction("ASSERT_TRUE", -99, 1, 1));
			FunctionMap.Add("ATAN", new SqlFunction("ATAN", 8, 1, 1));
			FunctionMap.Add("ATAN2", new SqlFunction("ATAN2", 8, 2, 2));
			FunctionMap.Add("AVG", "");
			FunctionMap.Add("BASE64", new SqlFunction("BASE64", 16, 1, 1));
			FunctionMap.Add("BIN", new SqlFunction("BIN", 16, 1, 1));
			FunctionMap.Add("BROUND", new SqlFunction("BROUND", 8, 1, 2));
			FunctionMap.Add("CASE", "");
			FunctionMap.Add("CBRT", new SqlFunction("CBRT", 8, 1, 1));
			FunctionMap.Add("CEIL", new SqlFunction("CEIL", 12, 1, 1));
			FunctionMap.Add("CEILING", new SqlFunction("CEILING", 12, 1, 1));
			FunctionMap.Add("COALESCE", new SqlFunction("COALESCE", 13, 2, 20));
			FunctionMap.Add("COLLECT_LIST", "");
			FunctionMap.Add("COLLECT_SET", "");
			FunctionMap.Add("CONCAT", new SqlFunction("CONCAT", 16, 2, 20));
			FunctionMap.Add("CONCAT_WS", new SqlFunction("CONCAT_WS", 16, 2, 20));
			FunctionMap.Add("CONV", new SqlFunction("CONV", 16, 3, 3));
			FunctionMap.Add("CORR", new SqlFunction("CORR", 8, 2, 2));
			FunctionMap.Add("COS", new SqlFunction("COS", 8, 1, 1));
			FunctionMap.Add("COSH", "");
			FunctionMap.Add("COUNT", "");
			FunctionMap.Add("COUNT_DISTINCT", "");
			FunctionMap.Add("COVAR_POP", new SqlFunction("COVAR_POP", 8, 2, 2));
			FunctionMap.Add("COVAR_SAMP", new SqlFunction("COVAR_SAMP", 8, 2, 2));
			FunctionMap.Add("CRC32", new SqlFunction("CRC32", 12, 1, 1));
			FunctionMap.Add("CUBE", "");
			FunctionMap.Add("CUME_DIST", "");
			FunctionMap.Add("CURRENT_DATABASE", "");
			FunctionMap.Add("CURRENT_DATE", new SqlFunction("CURRENT_DATE", 5, 0, 0));
			FunctionMap.Add("CURRENT_TIMESTAMP", new SqlFunction("CURRENT_TIMESTAMP", 5, 0, 0));
			FunctionMap.Add("DATE_ADD", new SqlFunction("DATE_ADD", 5, 2, 2));
			FunctionMap.Add("DATE_FORMAT", new SqlFunction("DATE_FORMAT", 16, 2, 2));
			FunctionMap.Add("DATE_SUB", new SqlFunction("DATE_SUB", 5, 2, 2));
			FunctionMap.Add("DATEDIFF", new SqlFunction("DATEDIFF", 11, 2, 2));
			FunctionMap.Add("DAY", new SqlFunction("DAY", 11, 1, 1));
			FunctionMap.Add("DAYOFMONTH", new SqlFunction("DAYOFMONTH", 11, 1, 1));
			FunctionMap.Add("DAYOFYEAR", new SqlFunction("DAYOFYEAR", 11, 1, 1));
			FunctionMap.Add("DECODE", new SqlFunction("DECODE", 16, 2, 2));
			FunctionMap.Add("DEGREES", new SqlFunction("DEGREES", 8, 1, 1));
			FunctionMap.Add("DENSE_RANK", "");
			FunctionMap.Add("DISTINCT", "");
			FunctionMap.Add("E", new SqlFunction("E", 8, 0, 0));
			FunctionMap.Add("ELT", new SqlFunction("ELT", 16, 2, 20));
			FunctionMap.Add("ENCODE", new SqlFunction("ENCODE", 1, 2, 2));
			FunctionMap.Add("EXP", new SqlFunction("EXP", 8, 1, 1));
			FunctionMap.Add("EXPLODE", "");
			FunctionMap.Add("EXPM1", "");
			FunctionMap.Add("EXTRACT", new SqlFunction("EXTRACT", 11, 1, 2));
			FunctionMap.Add("FACTORIAL", new SqlFunction("FACTORIAL", 12, 1, 1));
			FunctionMap.Add("FIND_IN_SET", new SqlFunction("FIND_IN_SET", 11, 2, 2));
			FunctionMap.Add("FIRST", "");
			FunctionMap.Add("FIRST_VALUE", "");
			FunctionMap.Add("FLOOR", new SqlFunction("FLOOR", 12, 1, 1));
			FunctionMap.Add("FORMAT_NUMBER", new SqlFunction("FORMAT_NUMBER", 16, 2, 2));
			FunctionMap.Add("FORMAT_STRING", new SqlFunction("FORMAT_STRING", 16, 0, 4));
			FunctionMap.Add("FROM_UNIXTIME", new SqlFunction("FROM_UNIXTIME", 16, 1, 2));
			FunctionMap.Add("FROM_UTC_TIMESTAMP", new SqlFunction("FROM_UTC_TIMESTAMP", 16, 1, 2));
			FunctionMap.Add("GET_JSON_OBJECT", new SqlFunction("GET_JSON_OBJECT", 16, 2, 2));
			FunctionMap.Add("GREATEST", "");
			FunctionMap.Add("GROUPING", "");
			FunctionMap.Add("GROUPING_ID", "");
			FunctionMap.Add("HASH", "");
			FunctionMap.Add("HEX", new SqlFunction("HEX", 16, 1, 1));
			FunctionMap.Add("HOUR", new SqlFunction("HOUR", 11, 1, 1));
			FunctionMap.Add("HYPOT", "");
			FunctionMap.Add("IF", "");
			FunctionMap.Add("IFNULL", "");
			FunctionMap.Add("IN", "");
			FunctionMap.Add("INITCAP", new SqlFunction("INITCAP", 16, 1, 1));
			FunctionMap.Add("INLINE", "");
			FunctionMap.Add("INPUT_FILE_NAME", "");
			FunctionMap.Add("INSTR", new SqlFunction("INSTR", 11, 2, 2));
			FunctionMap.Add("ISNAN", "");
			FunctionMap.Add("ISNOTNULL", new SqlFunction("ISNOTNULL", 3, 1, 1));
			FunctionMap.Add("ISNULL", new SqlFunction("ISNULL", 3, 1, 1));
			FunctionMap.Add("JAVA_METHOD", "");
			FunctionMap.Add("JSON_TUPLE", "");
			FunctionMap.Add("KURTOSIS", "");
			FunctionMap.Add("LAG", "");
			FunctionMap.Add("LAST", "");
			FunctionMap.Add("LAST_DAY", new SqlFunction("LAST_DAY", 16, 1, 1));
			FunctionMap.Add("LAST_VALUE", "");
			FunctionMap.Add("LCASE", new SqlFunction("LCASE", 16, 1, 1));
			FunctionMap.Add("LEAD", "");
			FunctionMap.Add("LEAST", "");
			FunctionMap.Add("LENGTH", new SqlFunction("LENGTH", 11, 1, 1));
			FunctionMap.Add("LEVENSHTEIN", new SqlFunction("LEVENSHTEIN", 11, 2, 2));
			FunctionMap.Add("LIKE", "");
			FunctionMap.Add("LN", new SqlFunction("LN", 8, 1, 1));
			FunctionMap.Add("LOCATE", new SqlFunction("LOCATE", 11, 2, 3));
			FunctionMap.Add("LOG", new SqlFunction("LOG", 8, 2, 2));
			FunctionMap.Add("LOG10", new SqlFunction("LOG10", 8, 1, 1));
			FunctionMap.Add("LOG1P", "");
			FunctionMap.Add("LOG2", new SqlFunction("LOG2", 8, 1, 1));
			FunctionMap.Add("LOWER", new SqlFunction("LOWER", 16, 1, 1));
			FunctionMap.Add("LPAD", new SqlFunction("LPAD", 16, 3, 3));
			FunctionMap.Add("LTRIM", new SqlFunction("LTRIM", 16, 1, 1));
			FunctionMap.Add("MAP", "");
			FunctionMap.Add("MAP_KEYS", new SqlFunction("MAP_KEYS", 13, 1, 1));
			FunctionMap.Add("MAP_VALUES", new SqlFunction("MAP_VALUES", 13, 1, 1));
			FunctionMap.Add("MAX", "");
			FunctionMap.Add("MD5", new SqlFunction("MD5", 16, 1, 1));
			FunctionMap.Add("MEAN", "");
			FunctionMap.Add("MIN", "");
			FunctionMap.Add("MINUTE", new SqlFunction("MINUTE", 11, 1, 1));
			FunctionMap.Add("MONOTONICALLY_INCREASING_ID", "");
			FunctionMap.Add("MONTH", "");
			FunctionMap.Add("MONTHS_BETWEEN", new SqlFunction("MONTHS_BETWEEN", 8, 2, 2));
			FunctionMap.Add("NAMED_STRUCT", "");
			FunctionMap.Add("NANVL", "");
			FunctionMap.Add("NEGATIVE", new SqlFunction("NEGATIVE", 8, 1, 1));
			FunctionMap.Add("NEXT_DAY", new SqlFunction("NEXT_DAY", 16, 2, 2));
			FunctionMap.Add("NOT", "");
			FunctionMap.Add("NOW", "");
			FunctionMap.Add("NTILE", new SqlFunction("NTILE", 11, 1, 1));
			FunctionMap.Add("NULLIF", new SqlFunction("NULLIF", 13, 2, 2));
			FunctionMap.Add("NVL", new SqlFunction("NVL", 13, 2, 2));
			FunctionMap.Add("NVL2", new SqlFunction("NVL2", 13, 2, 2));
			FunctionMap.Add("OR", "");
			FunctionMap.Add("PARSE_URL", new SqlFunction("PARSE_URL", 16, 2, 3));
			FunctionMap.Add("PERCENT_RANK", "");
			FunctionMap.Add("PI", new SqlFunction("PI", 8, 0, 0));
			FunctionMap.Add("PMOD", new SqlFunction("PMOD", 8, 2, 2));
			FunctionMap.Add("POSEXPLODE", "");
			FunctionMap.Add("POSITIVE", new SqlFunction("POSITIVE", 8, 1, 1));
			FunctionMap.Add("POW", new SqlFunction("POW", 8, 2, 2));
			FunctionMap.Add("POWER", new SqlFunction("POWER", 8, 2, 2));
			FunctionMap.Add("PRINTF", new SqlFunction("PRINTF", 16, 2, 20));
			FunctionMap.Add("QUARTER", "");
			FunctionMap.Add("RADIANS", new SqlFunction("RADIANS", 8, 1, 1));
			FunctionMap.Add("RAND", new SqlFunction("RAND", 8, 0, 1));
			FunctionMap.Add("RANDN", "");
			FunctionMap.Add("RANK", "");
			FunctionMap.Add("REFLECT", "");
			FunctionMap.Add("REGEXP_EXTRACT", new SqlFunction("REGEXP_EXTRACT", 16, 3, 3));
			FunctionMap.Add("REGEXP_REPLACE", new SqlFunction("REGEXP_REPLACE", 16, 3, 3));
			FunctionMap.Add("REPEAT", new SqlFunction("REPEAT", 16, 2, 2));
			FunctionMap.Add("REPLACE", new SqlFunction("REPLACE", 16, 3, 3));
			FunctionMap.Add("REVERSE", new SqlFunction("REVERSE", 16, 1, 1));
			FunctionMap.Add("RINT", "");
			FunctionMap.Add("RLIKE", "");
			FunctionMap.Add("ROLLUP", "");
			FunctionMap.Add("ROUND", new SqlFunction("ROUND", 8, 1, 2));
			FunctionMap.Add("ROW_NUMBER", "");
			FunctionMap.Add("RPAD", new SqlFunction("RPAD", 16, 3, 3));
			FunctionMap.Add("RTRIM", new SqlFunction("RTRIM", 16, 1, 1));
			FunctionMap.Add("SECOND", new SqlFunction("SECOND", 11, 1, 1));
			FunctionMap.Add("SENTENCES", new SqlFunction("SENTENCES", 13, 3, 3));
			FunctionMap.Add("SHA", new SqlFunction("SHA", 16, 1, 1));
			FunctionMap.Add("SHA1", new SqlFunction("SHA1", 16, 1, 1));
			FunctionMap.Add("SHA2", new SqlFunction("SHA2", 16, 1, 2));
			FunctionMap.Add("SHIFTLEFT", new SqlFunction("SHIFTLEFT", 12, 2, 2));
			FunctionMap.Add("SHIFTRIGHT", new SqlFunction("SHIFTRIGHT", 12, 2, 2));
			FunctionMap.Add("SHIFTRIGHTUNSIGNED", new SqlFunction("SHIFTRIGHTUNSIGNED", 12, 2, 2));
			FunctionMap.Add("SIGN", new SqlFunction("SIGN", 8, 1, 1));
			FunctionMap.Add("SIGNUM", "");
			FunctionMap.Add("SIN", new SqlFunction("SIN", 8, 1, 1));
			FunctionMap.Add("SINH", new SqlFunction("SINH", 8, 1, 1));
			FunctionMap.Add("SIZE", new SqlFunction("SIZE", 11, 1, 1));
			FunctionMap.Add("SKEWNESS", "");
			FunctionMap.Add("SORT_ARRAY", new SqlFunction("SORT_ARRAY", 13, 1, 1));
			FunctionMap.Add("SOUNDEX", new SqlFunction("SOUNDEX", 16, 1, 1));
			FunctionMap.Add("SPACE", "");
			FunctionMap.Add("SPARK_PARTITION_ID", "");
			FunctionMap.Add("SPLIT", new SqlFunction("SPLIT", 13, 2, 2));
			FunctionMap.Add("SQRT", new SqlFunction("SQRT", 8, 1, 1));
			FunctionMap.Add("STACK", "");
			FunctionMap.Add("STD", "");
			FunctionMap.Add("STDDEV", new SqlFunction("STDDEV", 8, 1, 1));
			FunctionMap.Add("STDDEV_POP", new SqlFunction("STDDEV_POP", 8, 1, 1));
			FunctionMap.Add("STDDEV_SAMP", new SqlFunction("STDDEV_SAMP", 8, 1, 1));
			FunctionMap.Add("STRUCT", "");
			FunctionMap.Add("SUBSTR", new SqlFunction("SUBSTR", 16, 2, 3));
			FunctionMap.Add("SUBSTRING", new SqlFunction("SUBSTRING", 16, 2, 3));
			FunctionMap.Add("SUBSTRING_INDEX", new SqlFunction("SUBSTRING_INDEX", 16, 3, 3));
			FunctionMap.Add("SUM", "");
			FunctionMap.Add("TAN", new SqlFunction("TAN", 8, 1, 1));
			FunctionMap.Add("TANH", new SqlFunction("TANH", 8, 1, 1));
			FunctionMap.Add("TO_DATE", new SqlFunction("TO_DATE", 5, 1, 1));
			FunctionMap.Add("TO_UNIX_TIMESTAMP", new SqlFunction("TO_UNIX_TIMESTAMP", 12, 0, 2));
			FunctionMap.Add("TO_UTC_TIMESTAMP", new SqlFunction("TO_UTC_TIMESTAMP", 6, 1, 2));
			FunctionMap.Add("TRANSLATE", new SqlFunction("TRANSLATE", 16, 3, 3));
			FunctionMap.Add("TRIM", new SqlFunction("TRIM", 16, 1, 1));
			FunctionMap.Add("TRUNC", new SqlFunction("TRUNC", 16, 2, 2));
			FunctionMap.Add("UCASE", new SqlFunction("UCASE", 16, 1, 1));
			FunctionMap.Add("UNBASE64", new SqlFunction("UNBASE64", 1, 1, 1));
			FunctionMap.Add("UNHEX", new SqlFunction("UNHEX", 1, 1, 1));
			FunctionMap.Add("UNIX_TIMESTAMP", new SqlFunction("UNIX_TIMESTAMP", 12, 0, 2));
			FunctionMap.Add("UPPER", new SqlFunction("UPPER", 16, 1, 1));
			FunctionMap.Add("VAR_POP", new SqlFunction("VAR_POP", 8, 1, 1));
			FunctionMap.Add("VAR_SAMP", new SqlFunction("VAR_SAMP", 8, 1, 1));
			FunctionMap.Add("VARIANCE", new SqlFunction("VARIANCE", 8, 1, 1));
			FunctionMap.Add("WEEKOFYEAR", new SqlFunction("WEEKOFYEAR", 11, 1, 1));
			FunctionMap.Add("WHEN", "");
			FunctionMap.Add("WINDOW", "");
			FunctionMap.Add("XPATH", new SqlFunction("XPATH", 13, 2, 2));
			FunctionMap.Add("XPATH_BOOLEAN", new SqlFunction("XPATH_BOOLEAN", 3, 2, 2));
			FunctionMap.Add("XPATH_DOUBLE", new SqlFunction("XPATH_DOUBLE", 8, 2, 2));
			FunctionMap.Add("XPATH_FLOAT", new SqlFunction("XPATH_FLOAT", 15, 2, 2));
			FunctionMap.Add("XPATH_INT", new SqlFunction("XPATH_INT", 11, 2, 2));
			FunctionMap.Add("XPATH_LONG", new SqlFunction("XPATH_LONG", 12, 2, 2));
			FunctionMap.Add("XPATH_NUMBER", new SqlFunction("XPATH_NUMBER", 8, 2, 2));
			FunctionMap.Add("XPATH_SHORT", new SqlFunction("XPATH_SHORT", 10, 2, 2));
			FunctionMap.Add("XPATH_STRING", new SqlFunction("XPATH_STRING", 16, 2, 2));
			FunctionMap.Add("YEAR", new SqlFunction("YEAR", 11, 1, 1));
			// Operator symbols are stored the same way as function names, so they also reach the
			// ServerSideFunctions list.
			FunctionMap.Add("|", "");
			FunctionMap.Add("~", "");
		}
	}
}
