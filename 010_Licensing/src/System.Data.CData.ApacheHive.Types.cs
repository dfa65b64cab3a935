/*
 * Declares the delegate types, enumerations, interfaces and interop structs that the rest of the
 * program builds on; the only executable code is Defaults.IsEnabled, which returns false. The
 * CData.Sql interfaces connect through their signatures: an IDataConnection exposes metadata,
 * settings keyed by DbOptions, function registration and an ILogger; IQueryEvaluation.CanExecute
 * returns an IQueryEvaluationResult; and IResultSet hands paging events to INextPageWatcher
 * instances. The Licensing interfaces are linked the same way, for example IValueStore takes an
 * IDataStream through SetStream, which in turn takes an IStreamBuffer through SetBuffer. The
 * structs at the end hold raw pointers and pointer-sized fields, so their layout depends on field
 * order and process bitness.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.Odbc;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Text;
using System.IO;
using System.Diagnostics;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Drawing;
using Microsoft.Win32;
using System.Xml.Xsl;
using System.Diagnostics.Contracts;
using System.Reflection;
using System.Diagnostics.CodeAnalysis;
using System.Security.Cryptography;
using System.Transactions;
using System.Management;
using nsoftware.Sys.Internal.Public;

namespace Licensing
{
    internal partial class Callbacks
    {
        /// <summary>
        /// Delegates nested in the partial Callbacks class are named from outside as
        /// Callbacks.ObjectAction and so on.
        /// </summary>
        public delegate void ObjectAction(object value);
        /// <summary>
        /// The ref parameter lets the target assign a new array, and the caller's variable then
        /// refers to that new array instead of the one it passed in.
        /// </summary>
        public delegate void IntArrayRefAction(ref int[] values);
        /// <summary>
        /// As with IntArrayRefAction, ref lets the target replace the buffer outright, not just
        /// write into the one it received.
        /// </summary>
        public delegate void ByteArrayRefAction(ref byte[] buffer);
        /// <summary>
        /// The two parameters have different types, abc and aaz, so swapping the arguments fails to
        /// compile unless one type converts to the other.
        /// </summary>
        public delegate int CompareItems(abc first, aaz second);
        public delegate byte[] ByteArrayFactory(int length);
        /// <summary>
        /// JhAction, JhCallback and JhHandler share the signature void(jh), but each is a distinct
        /// delegate type, so an instance of one is not assignable to another without wrapping, e.g.
        /// new JhHandler(action.Invoke).
        /// </summary>
        public delegate void JhAction(jh item);
        public delegate jh JhFactory(int index);
        public delegate int IntProvider();
        public delegate void JhCallback(jh item);
        /// <summary>
        /// This is its own delegate type, so a System.Predicate&lt;jh&gt; is not accepted where a
        /// JhPredicate is expected without wrapping it.
        /// </summary>
        public delegate bool JhPredicate(jh item);
        public delegate int ByteArrayCounter(byte[] buffer);
        public delegate int IntTransform(int value);
        public delegate byte[] ByteArrayTransform(byte[] buffer, int length);
        public delegate void JhHandler(jh item);
        public delegate Fu FuFactory(int index, bool flag);
    }

    internal static class Defaults
    {
        /// <summary>
        /// The local is set to false and returned unchanged, so every call returns false and
        /// callers that branch on it always take the disabled path.
        /// </summary>
        public static bool IsEnabled()
        {
            bool result = false;
            return result;
        }
    }
}

namespace CData.Sql
{
    /// <summary>
    /// Members take implicit values from zero in declaration order: NONE is 0, EQUAL is 1 and
    /// CUSTOM is 14, and default(ComparisonType) is NONE. Inserting a member mid-list renumbers
    /// every later one, which changes any value stored or compared as an int.
    /// </summary>
    public enum ComparisonType
    {
        NONE,
        EQUAL,
        BIGGER_EQUAL,
        BIGGER,
        SMALLER_EQUAL,
        SMALLER,
        NOT_EQUAL,
        IS_NOT,
        IS,
        /// <summary>
        /// This is an enum member with value 9, not the bool literal false.
        /// </summary>
        FALSE,
        LIKE,
        IN,
        NOT_IN,
        CONTAINS,
        CUSTOM,
    }

    /// <summary>
    /// Keys for provider settings: IDataConnection.GetDbOption and
    /// IProviderOptionsExtension.GetConfig both take a DbOptions and return object, so each caller
    /// must cast the result to the type that option carries. ADOOpsFullColumnNameForJoins is 0 and
    /// therefore also the default value.
    /// </summary>
    public enum DbOptions
    {
        ADOOpsFullColumnNameForJoins,
        ADOOpsTableAliasAsPrefix,
        AllowDateLiterals,
        AllowListExtraColumns,
        AllowMultipleSchemas,
        AllowUpdatesWithoutKey,
        AllowNormalizeSQL,
        AllowEvaluateCriteria,
        AllowScalarFunctions,
        AltQueryProcessor,
        BatchOperationMode,
        BinaryDataFormat,
        BinaryDataOperation,
        CacheKeyProperties,
        CacheMetadataSchemas,
        CacheMetadataTables,
        CacheMetadataTableColumns,
        CacheMetadataProcedures,
        CacheMetadataProcedureParameters,
        CacheMetadataIndex,
        CaseSensitive,
        CatalogProperty,
        CultureName,
        CustomizedProviderFunctionFilter,
        CustomizedSysTableColumns,
        CustomizedSysViewColumns,
        CustomizedSysTables,
        CustomizedSysViews,
        CheckCacheUseParentId,
        ClientPagingMode,
        CreateSchemaProcedures,
        CriteriaDateFilter,
        DataTypeExtensionClass,
        DataContextChain,
        DefaultCatalog,
        DDLCapabilities,
        DMLCapabilities,
        Dialect,
        DisableEngineOptimization,
        ExpandAsteriskColumn,
        ExternalBulkInfoColumns,
        ExpandCatalogSchemas,
        FlexibleSchema,
        FunctionResolverExtension,
        HasDynamicProperty,
        HasEmbeddedOAuthToken,
        IdentifierCloseQuote,
        IdentifierOpenQuote,
        IdentifierPattern,
        IsBulkModeSupport,
        JdbcDbUrlPattern,
        KeyProperties,
        MaxCachePageCount,
        MaximumRequestRetries,
        MaxKeyColumnSize,
        NewGeneralEvaluation,
        /// <summary>
        /// This member shares its name with the NormalizationOptions enum declared below; they do
        /// not clash because the member is always reached as DbOptions.NormalizationOptions.
        /// </summary>
        NormalizationOptions,
        NumericFunctions,
        ParameterNameMaxLength,
        ParseSql,
        PersistingInternalTables,
        PreferredCacheOptions,
        PreferredDateFormats,
        ProviderOptionsExtensionClass,
        PseudoColumns,
        PseudoFunctions,
        PagingMode,
        QueryEvaluation,
        QueryFullMetadata,
        QueryPassthroughAlternativeName,
        QuerySlicer,
        ReplicateQueryIndividualRecords,
        ReplicationGetDeletedBuffer,
        ReplicationMinDateQuery,
        ReplicationMinFunction,
        ReplicationStartDate,
        ReplicationSkipGetDeleted,
        ReplicationSupportDeleted,
        ReplicationTimeCheckColumns,
        IgnoreIntervalsOnInitialReplicate,
        ReplicationReplaceInvalidDatesWithNull,
        ReplicationSkipTables,
        ReportsGMTTime,
        RetryWaitTime,
        ResultsIncludeSchema,
        SchemaProperty,
        ServerSideFunctions,
        SortProcedures,
        SortTables,
        SourceDatetimeStringFormat,
        SourceResolvesAliases,
        SourceResolvesConstantColumns,
        SourceResolvesFunctions,
        SQLDialectCustomCompareOp,
        SQLCapabilityCriteria,
        StringFunctions,
        SupportsAccessMultipleIdSelect,
        SupportsDateLiterals,
        SupportsDataStorage,
        SupportDeleteAll,
        SupportUpsert,
        SupportNoTableQuery,
        SupportSchemaOnlyQuery,
        SupportsMultipleCatalogs,
        SupportsMultipleSchemas,
        SupportTransaction,
        SupportsMetadataTableExactFilter,
        TableNameDelimiter,
        TimeDateFunctions,
        UseConnectionPooling,
        UseGMTForDates,
        UseInternalName,
        UseMappedInput,
        UseNewHttpApi,
        UseNewResultSetPolicy,
        UseOAuth,
        UseSSL,
        UseVectorItemsInBatch,
        XAuthProperties,
        /// <summary>
        /// A member added at the end of the list changes no earlier member's number; one inserted
        /// elsewhere shifts every member after it.
        /// </summary>
        HttpInBufferSize,
    }

    /// <summary>
    /// Statements are added with AddBatch, with or without a QueryParameterCollection; ExecuteBatch
    /// returns an int array, and GetBatchAffectedRows and GetBatchError are read by index, with
    /// GetBatchCount giving the upper bound for that index.
    /// </summary>
    public interface IBatchOperationMgr
    {
        void AddBatch(SqlParser query);
        void AddBatch(SqlParser query, QueryParameterCollection parameters);
        void ClearBatch();
        int[] ExecuteBatch();
        int GetBatchAffectedRows(int index);
        System.Exception GetBatchError(int index);
        int GetBatchCount();
    }

    /// <summary>
    /// Acquire takes an edition and a connection string, optionally with an OrderedMap of
    /// properties, and returns an IDataConnection; ReleaseConn hands one back, ClearPool is keyed
    /// by connection string alone, and ClearAll takes no key.
    /// </summary>
    public interface IConnectionPool
    {
        IDataConnection Acquire(string edition, string connectionString);
        IDataConnection Acquire(string edition, string connectionString, Licensing.OrderedMap properties);
        void ReleaseConn(IDataConnection conn);
        void ClearPool(string connectionString);
        void ClearAll();
    }

    /// <summary>
    /// Data type and scale are plain ints, so the valid type codes are agreed between callers and
    /// implementers rather than fixed by an enum here.
    /// </summary>
    public interface IConvertibleObject
    {
        object ConvertTo(int dataType, int scale);
    }

    /// <summary>
    /// Metadata lookups take catalog, schema and object name strings and return arrays of info
    /// objects. GetNext returns another IDataAccess, so implementations can be linked one after
    /// another; the transaction setters pair with GetAutoCommit and GetIsolationLevel.
    /// </summary>
    public interface IDataAccess
    {
        DbOption GetDbOption();
        IDataAccess GetNext();
        int GetIsolationLevel();
        bool GetAutoCommit();
        string[] GetCatalogs();
        SchemaInfo[] GetSchemas(string catalog);
        TableInfo[] GetTables(string catalog, string schema, string table);
        TableInfo[] GetViews(string catalog, string schema, string view);
        ColumnInfo[] GetColumns(string catalog, string schema, string table);
        IndexInfo[] GetIndexes(string catalog, string schema, string table);
        SpInfo[] GetProcedures(string catalog, string schema, string procedure);
        SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);
        IResultSet PrepareQuery(SQLQuery sqlQuery);
        IResultSet ExecuteQuery(SQLQuery sqlQuery, QueryParameterCollection commandParameters, int behavior);
        void TestConnection();
        void Connect();
        void Disconnect();
        void Reset();
        void SetAutoCommit(bool commitOption);
        void BeginTransaction();
        void CommitTransaction();
        void RollbackTransaction();
        void SetIsolationLevel(int level);
    }

    /// <summary>
    /// Besides metadata, a connection exposes named string properties, listed by
    /// ListConnectionPropertyNames and read or written by name, object-typed settings through
    /// GetDbOption, and an ILogger. RegisterFunction takes the same IFunction type that
    /// IFunctionResolver.Register takes, and GetFunctionResolver returns a resolver for a given
    /// SqlStatement.
    /// </summary>
    public interface IDataConnection
    {
        string GetCatalogName();
        string GetSchemaName();
        Licensing.ColumnList<string> ListConnectionPropertyNames();
        string GetConnectionProperty(string name);
        void SetConnectionProperty(string name, string value);
        TableInfo[] GetTables(string catalog, string schema, string table);
        TableInfo[] GetViews(string catalog, string schema, string view);
        ColumnInfo[] GetColumns(string catalog, string schema, string table);
        SpInfo[] GetProcedures(string catalog, string schema, string procedure);
        SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure);
        object GetDbOption(DbOptions option);
        void RegisterFunction(IFunction function);
        IFunctionResolver GetFunctionResolver(SqlStatement statement);
        ILogger GetLogger();
    }

    public interface IDataMetadata
    {
        ColumnInfo[] GetTableMetadata(string catalog, string schema, string table);
    }

    /// <summary>
    /// Command type and behavior are plain ints rather than enum values, so their meaning depends
    /// on codes agreed between caller and implementer.
    /// </summary>
    public interface IDataStatement
    {
        SqlParser GetQuery();
        int GetCommandType();
        int GetBehavior();
        QueryParameterCollection GetCommandParameters();
    }

    /// <summary>
    /// GetSupportedDataTypes lists int type codes; CanConvertTo and ConvertTo both receive the
    /// source column's ColumnInfo, so a conversion can depend on column metadata as well as on the
    /// target type.
    /// </summary>
    public interface IDataTypeExtension
    {
        int[] GetSupportedDataTypes();
        string GetDataTypeName(ColumnInfo info);
        bool CanConvertTo(ColumnInfo info, int type);
        object ConvertTo(object orgValue, ColumnInfo info, int dataType);
    }

    public interface IExtraInfo
    {
        string GetExtraInfo(string infoName);
        string[] ListExtraInfoNames();
    }

    /// <summary>
    /// Ties a SqlFormulaColumn to an IFunction; Evaluate here takes a single object, whereas
    /// IFunction.Evaluate takes an object array.
    /// </summary>
    public interface IFormula
    {
        SqlFormulaColumn GetColumn();
        IFunction GetFunction();
        object Evaluate(object data);
    }

    /// <summary>
    /// GetMinArgs and GetMaxArgs bound the argument count. Prepare receives IFunctionArg values,
    /// each exposing a ColumnInfo binding and a SqlValue binding, and returns an IFunctionArg,
    /// while Evaluate works on plain object values.
    /// </summary>
    public interface IFunction
    {
        object Evaluate(object[] parameters);
        IFunctionArg Prepare(IFunctionArg[] args);
        string GetName();
        int GetReturnDataType();
        int GetMaxArgs();
        int GetMinArgs();
        /// <summary>
        /// IFunctionResolver also has an IsServerSideFunction, but that one takes a table name and
        /// a formula instead of being asked of the function itself.
        /// </summary>
        bool IsServerSideFunction();
        bool IsAggregateFunction();
    }

    public interface IFunctionArg
    {
        ColumnInfo GetDynamicBinding();
        SqlValue GetStaticBinding();
    }

    /// <summary>
    /// ResolveFunction maps a SqlFormulaColumn to an IFunction, GetRegisteredFunction looks one up
    /// by name with int search options, and Register adds one.
    /// </summary>
    public interface IFunctionResolver
    {
        IFunction ResolveFunction(SqlFormulaColumn formula);
        IFunction GetRegisteredFunction(string name, int searchOptions);
        void Register(IFunction function);
        bool IsServerSideFunction(string tableName, SqlFormulaColumn formula);
    }

    /// <summary>
    /// Log overloads accept a string, a whole byte array, a byte-array slice given by offset and
    /// length, or a format string with string arguments; LogException takes an int verbosity rather
    /// than a log level.
    /// </summary>
    public interface ILogger
    {
        void Log(int logLevel, string code, string message);
        void Log(int logLevel, string code, byte[] message);
        void Log(int logLevel, string code, byte[] message, int offset, int length);
        void Log(int logLevel, string code, string format, string[] args);
        void LogException(int verbosity, string code, System.Exception ex);
    }

    public interface IMultipleResultSet
    {
        bool NextResult();
    }

    /// <summary>
    /// Instances are registered through IResultSet.AddNextPageWatcher; OnNextPage receives only the
    /// sender, while OnPageEnd receives a PageInfo.
    /// </summary>
    public interface INextPageWatcher
    {
        void OnNextPage(object sender);
        void OnPageEnd(PageInfo nextPage);
    }

    /// <summary>
    /// MoveToFirstPage and NextPage return bool, so a paging loop can stop when one returns false,
    /// and IsPagingSupport can be checked before either is used.
    /// </summary>
    public interface IPageResult
    {
        bool SetIndexWithinPage(int idx);
        int GetRowsInPage();
        void SetCacheSize(int size);
        int GetCacheSize();
        bool MoveToFirstPage();
        bool NextPage();
        bool IsPagingSupport();
    }

    /// <summary>
    /// GetConfig takes the same DbOptions key as IDataConnection.GetDbOption and likewise returns
    /// object, so its results need the same casts.
    /// </summary>
    public interface IProviderOptionsExtension
    {
        void Initialize();
        IDataConnection GetDataConnection();
        object GetConfig(DbOptions dboption);
    }

    /// <summary>
    /// SetConnection and GetConnection match ISupportConnection, but the two interfaces are
    /// unrelated, so implementing one does not make a class an implementer of the other.
    /// </summary>
    public interface IQueryEvaluation
    {
        IQueryEvaluationResult CanExecute(SQLQuery query);
        IDataConnection GetConnection();
        void SetConnection(IDataConnection connection);
    }

    /// <summary>
    /// GetResultInfo yields Complete, None or Partial. Unsupported operations come as a RenameMap
    /// keyed by OperationRank, each key mapping to a ColumnList of objects, beside the flat
    /// ColumnList from GetUnsupportedElements.
    /// </summary>
    public interface IQueryEvaluationResult
    {
        ResultInfo GetResultInfo();
        SQLQuery GetExecutableQuery();
        Licensing.ColumnList<object> GetUnsupportedElements();
        Licensing.RenameMap<OperationRank, Licensing.ColumnList<object>> GetUnsupportedOperations();
    }

    /// <summary>
    /// Previous, Next and Absolute return bool. The second GetValue overload also takes an int
    /// dataType, as IConvertibleObject.ConvertTo does.
    /// </summary>
    public interface IResultSet
    {
        bool Previous();
        bool Next();
        bool Absolute(int row);
        void Close();
        ColumnInfo[] GetMetadata();
        object GetValue(int colIndex);
        object GetValue(int colIndex, int dataType);
        int GetColumnCount();
        int GetRowsAffected();
        void AddNextPageWatcher(INextPageWatcher watcher);
    }

    /// <summary>
    /// Output values are requested by parameter name plus an int data type, and the return value by
    /// data type alone.
    /// </summary>
    public interface ISPResultSet
    {
        SpParameterInfo[] GetOutputParameters();
        object GetOutputValue(string parameterName, int dataType);
        object GetReturnValue(int dataType);
    }

    /// <summary>
    /// Clone returns object, so callers must cast the copy back to the element type.
    /// </summary>
    public interface ISqlCloneable
    {
        object Clone();
    }

    /// <summary>
    /// Together with ISqlQueryVisitor this forms the visitor pattern: Accept receives a visitor
    /// that has one Visit overload each for SqlTable, SqlStatement, SqlColumn and SqlConditionNode.
    /// C# chooses among those overloads by the argument's static type at compile time.
    /// </summary>
    public interface ISqlElement
    {
        void Accept(ISqlQueryVisitor visitor);
    }

    /// <summary>
    /// The constraint limits T to ISqlElement types, and CompareTo takes a T, so an element
    /// compares only against the type named in its declaration.
    /// </summary>
    public interface ISqlElementComparable<T> where T : ISqlElement
    {
        int CompareTo(T o);
    }

    public interface ISqlExprEvaluator
    {
        SqlValue Evaluate(SqlExpression expr);
    }

    public interface ISqlQueryVisitor
    {
        void Visit(SqlTable table);
        void Visit(SqlStatement stmt);
        void Visit(SqlColumn column);
        void Visit(SqlConditionNode criteria);
    }

    public interface ISupportConnection
    {
        void SetConnection(IDataConnection conn);
        IDataConnection GetConnection();
    }

    /// <summary>
    /// Each method takes a SqlTable together with a TablePartType, so one table can be treated
    /// differently as a NestedJoin, NestedQuery, SimpleTable or JoinPart.
    /// </summary>
    public interface ITableMatch
    {
        SqlTable Create(SqlTable t, TablePartType type);
        bool Accept(SqlTable t, TablePartType type);
        bool Unwind(SqlTable t, TablePartType type);
    }

    /// <summary>
    /// NONE is the last member, with value 9, so a zero-initialized JoinType field reads LEFT, not
    /// NONE.
    /// </summary>
    public enum JoinType
    {
        LEFT,
        RIGHT,
        FULL,
        INNER,
        CROSS,
        NATURAL,
        COMMA,
        LEFT_SEMI,
        LEFT_ANTI,
        NONE,
    }

    /// <summary>
    /// Not marked [Flags], so members are consecutive integers, not bits: ImplicitNaturalJoin (1)
    /// OR ImplicitCrossJoin (2) gives 3, which is ImplicitInnerJoin, so combining members with |
    /// does not form a set.
    /// </summary>
    public enum NormalizationOptions
    {
        ImplicitCommaJoin,
        ImplicitNaturalJoin,
        ImplicitCrossJoin,
        ImplicitInnerJoin,
        TableExprWithQuery,
        CriteriaWithSubQuery,
        CriteriaWithNot,
        Criteria,
        ResolveTableAlias,
        FixUniqueAlias,
        CriteriaInJoin,
        OperationExpression,
        AppendNestedQueryTableName,
        RightJoin,
        MinimizeCriteria,
        ConstantColumn,
        FormulaAlias,
        NestedJoin,
        Distinct,
        Count_Distinct,
        PredictTrue,
        EquiInnerJoin,
        SemiAntiJoin,
        FunctionSubstitute,
        RemoveDistinctIfColumnUnique,
        StrExprOrderBy,
        WrapSubExpr,
    }

    /// <summary>
    /// Serves as the key type of the map from IQueryEvaluationResult.GetUnsupportedOperations; None
    /// is 0 and Full is 11.
    /// </summary>
    public enum OperationRank
    {
        None,
        Where,
        Join,
        Grouping,
        Having,
        OrderBy,
        Limit,
        Offset,
        SubSelect,
        Union,
        SelectListItem,
        Full,
    }

    /// <summary>
    /// Complete is 0, so an unset ResultInfo reads Complete rather than None.
    /// </summary>
    public enum ResultInfo
    {
        Complete,
        None,
        Partial,
    }

    /// <summary>
    /// Asc is 0 and therefore the default sort order.
    /// </summary>
    public enum SortOrder
    {
        Asc,
        Desc,
    }

    public enum SqlAlterOptions
    {
        ADD_COLUMN,
        ALTER_COLUMN,
        DROP_COLUMN,
        RENAME_COLUMN,
        RENAME_TABLE,
        ADD_FOREIGN_KEY,
    }

    /// <summary>
    /// Ordered from the largest unit to the smallest, YEAR 0 through SECOND 5.
    /// </summary>
    public enum SqlIntervalFieldTypes
    {
        YEAR,
        MONTH,
        DAY,
        HOUR,
        MINUTE,
        SECOND,
    }

    /// <summary>
    /// Unknown is 0, so an unset operator is neither And nor Or.
    /// </summary>
    public enum SqlLogicalOperator
    {
        Unknown,
        And,
        Or,
    }

    public enum SqlMergeOpType
    {
        MERGE_UPDATE,
        MERGE_INSERT,
    }

    public enum SqlOperationType
    {
        CONCAT,
        PLUS,
        MINUS,
        MULTIPLY,
        DIVIDE,
        MODULUS,
    }

    /// <summary>
    /// UNKNOWN is 0 and NULL is 1, so a default SqlValueType is UNKNOWN, not NULL.
    /// </summary>
    public enum SqlValueType
    {
        UNKNOWN,
        NULL,
        STRING,
        BOOLEAN,
        NUMBER,
        DATETIME,
        BINARY,
    }

    /// <summary>
    /// Passed with each table to every ITableMatch method; NestedJoin is 0 and the default.
    /// </summary>
    public enum TablePartType
    {
        NestedJoin,
        NestedQuery,
        SimpleTable,
        JoinPart,
    }

    /// <summary>
    /// Identifier is 0 and the default; Reference is 15.
    /// </summary>
    public enum TokenKind
    {
        Identifier,
        Keyword,
        Parameter,
        Str,
        UnquotedStr,
        Number,
        Bool,
        Operator,
        Comment,
        Open,
        Close,
        Dot,
        Null,
        ESCInitiator,
        ESCTerminator,
        Reference,
    }

    public enum UnionType
    {
        UNION,
        UNION_ALL,
        EXCEPT,
        INTERSECT,
    }

    public enum WinFrameOptionType
    {
        UNBOUNDED_PRECEDING,
        UNBOUNDED_FOLLOWING,
        CURRENT_ROW,
        PRECEDING,
        FOLLOWING,
    }

    public enum WinFrameType
    {
        ROWS,
        RANGE,
    }
}

namespace System.Data.CData.ApacheHive
{
    /// <summary>
    /// ListSchemas returns a List&lt;string&gt; rather than a read-only collection, and GetSchema
    /// takes a schema name and returns a string.
    /// </summary>
    public interface ISchemaDefinition
    {
        System.Collections.Generic.List<string> ListSchemas();
        string GetSchema(string schemaName);
    }

    /// <summary>
    /// Both follow the ADO.NET event shape of a sender plus RowUpdatedEventArgs or
    /// RowUpdatingEventArgs from System.Data.Common.
    /// </summary>
    public delegate void RowUpdatedEventHandler(object sender, System.Data.Common.RowUpdatedEventArgs e);
    public delegate void RowUpdatingEventHandler(object sender, System.Data.Common.RowUpdatingEventArgs e);
    /// <summary>
    /// The global:: prefix is needed: inside namespace System.Data.CData.ApacheHive a bare CData
    /// resolves to System.Data.CData first, and CData.Sql.TransformEventArgs would be looked up
    /// there.
    /// </summary>
    public delegate void SyncTransformEventHandler(object sender, global::CData.Sql.TransformEventArgs e);
    /// <summary>
    /// Being internal, these may take argument types that are not public; a public delegate with
    /// such a parameter would not compile.
    /// </summary>
    internal delegate void TemplateRowUpdatedEventHandler(object sender, TemplateRowUpdatedEventArgs e);
    internal delegate void TemplateRowUpdatingEventHandler(object sender, TemplateRowUpdatingEventArgs e);
}

namespace Licensing
{
    /// <summary>
    /// Only ReportStatus carries an int code; the other methods take the message alone.
    /// </summary>
    internal interface IStatusSink
    {
        void ReportStatus(int code, string message);
        void ReportMessage(string message);
        void ReportWarning(string message);
        void ReportError(string message);
        void ReportDebug(string message);
        void ReportTrace(string message);
    }

    /// <summary>
    /// CanMerge and Merge take the same left and right pair, so a caller can test a pair with
    /// CanMerge before merging it.
    /// </summary>
    internal interface IExpressionMerger
    {
        bool CanMerge(global::CData.Sql.SqlExpression left, global::CData.Sql.SqlExpression right);
        global::CData.Sql.SqlExpression Merge(global::CData.Sql.SqlExpression left, global::CData.Sql.SqlExpression right);
    }

    /// <summary>
    /// Annotate returns void, so its effect is on its arguments or elsewhere, and table columns are
    /// available to it through the IDataMetadata argument's GetTableMetadata.
    /// </summary>
    internal interface IQueryAnnotator
    {
        void Annotate(global::CData.Sql.SqlQueryStatement statement, global::CData.Sql.IDataMetadata metadata);
    }

    /// <summary>
    /// Combines many get/set pairs with send, connect and event-style methods. Its stream is an
    /// IDataStream set through SetStream; the On* methods take an Http2Exception for error, close
    /// and timeout, a byte array with a final flag for data, and an int code with bytes for
    /// messages.
    /// </summary>
    internal interface IValueStore
    {
        object GetTag();
        void SetTag(object value);
        string GetName();
        void SetName(string value);
        int GetMode();
        void SetMode(int value);
        string GetText();
        void SetText(string value);
        int GetTimeout();
        void SetTimeout(int value);
        /// <summary>
        /// IsConnected has no setter, unlike most values here, so connection state is read only
        /// through this interface.
        /// </summary>
        bool IsConnected();
        bool GetKeepAlive();
        void SetKeepAlive(bool value);
        bool GetBlocking();
        void SetBlocking(bool value);
        long GetByteCount();
        void SetByteCount(long value);
        bool GetLinger();
        void SetLinger(bool value);
        bool GetNoDelay();
        void SetNoDelay(bool value);
        bool GetReuseAddress();
        void SetReuseAddress(bool value);
        int GetBufferSize();
        void SetBufferSize(int value);
        bool GetSecure();
        void SetSecure(bool value);
        int GetRetryCount();
        void SetRetryCount(int value);
        bool GetAcceptData();
        void SetAcceptData(bool value);
        bool GetSingleLine();
        void SetSingleLine(bool value);
        int GetMaxLineLength();
        void SetMaxLineLength(int value);
        bool GetIdle();
        void SetIdle(bool value);
        bool GetLocalMode();
        void SetLocalMode(bool value);
        bool GetFirewall();
        void SetFirewall(bool value);
        int GetLocalPort();
        void SetLocalPort(int value);
        int GetRemotePort();
        void SetRemotePort(int value);
        int GetReadTimeout();
        void SetReadTimeout(int value);
        int GetWriteTimeout();
        void SetWriteTimeout(int value);
        byte[] GetEol();
        void SetEol(byte[] value);
        int GetVersion();
        void SetVersion(int value);
        bool GetUseProxy();
        void SetUseProxy(bool value);
        bool GetValidate();
        void SetValidate(bool value);
        bool GetCompress();
        void SetCompress(bool value);
        bool GetAutoFlush();
        void SetAutoFlush(bool value);
        bool GetTrace();
        void SetTrace(bool value);
        void Reset();
        void SetAborted(bool value);
        void Close(bool graceful, bool notify);
        void Send(byte[] data);
        /// <summary>
        /// Send has a whole-array overload and an offset and length slice overload; SendWithFlags
        /// adds an int flags argument to the slice form.
        /// </summary>
        void Send(byte[] data, int offset, int length);
        void SendWithFlags(byte[] data, int offset, int length, int flags);
        int GetAvailable();
        void SendRaw(byte[] data);
        void Connect();
        void SetStream(IDataStream stream);
        IDataStream GetStream();
        void Disconnect();
        void OnError(Http2Exception error);
        void OnClosed(Http2Exception error);
        void OnData(byte[] data, bool final);
        void OnTimeout(Http2Exception error);
        void OnConnected();
        void OnMessage(int code, byte[] data);
    }

    /// <summary>
    /// Extends the framework ICryptoTransform, so implementers also provide TransformBlock,
    /// TransformFinalBlock, the block size and reuse properties, and Dispose; ICryptoTransform
    /// already inherits IDisposable. GetIV and SetIV expose the initialization vector as a byte
    /// array.
    /// </summary>
    internal interface ICryptoBlockTransform : System.Security.Cryptography.ICryptoTransform, System.IDisposable
    {
        byte[] GetIV();
        void SetIV(byte[] iv);
    }

    /// <summary>
    /// ILongWriter below has the same shape except that its line method is named WriteLine, so a
    /// class needs both method names to implement both interfaces.
    /// </summary>
    internal interface ILogWriter
    {
        void WriteLogLine(int level, string message);
        void WriteProgress(long bytes, int percent);
    }

    /// <summary>
    /// IReportSink2 has the same three shapes, an int with a string, three strings, and a name with
    /// a value, under different method names.
    /// </summary>
    internal interface ITraceWriter
    {
        void WriteTrace(int level, string message);
        void WriteEntry(string first, string second, string third);
        void WritePair(string name, string value);
    }

    /// <summary>
    /// Incoming and outgoing directions each have a plain and a Raw method with identical
    /// parameters, a buffer slice plus a bool final flag.
    /// </summary>
    internal interface IBufferWriter
    {
        void WriteIncoming(byte[] buffer, int offset, int length, bool final);
        void WriteOutgoing(byte[] buffer, int offset, int length, bool final);
        void WriteIncomingRaw(byte[] buffer, int offset, int length, bool final);
        void WriteOutgoingRaw(byte[] buffer, int offset, int length, bool final);
        void WriteText(string text);
    }

    /// <summary>
    /// Unlike IStatusSink, the int code sits on ReportError here rather than on a status method.
    /// </summary>
    internal interface IErrorReporter2
    {
        void ReportInfo(string message);
        void ReportWarning(string message);
        void ReportError(int code, string message);
        void ReportDebug(string message);
        void ReportTrace(string message);
    }

    /// <summary>
    /// ProcessToken takes a SaslStatus and a token and returns bytes, while HasInitialResponse and
    /// IsEstablished are bool queries beside the string from GetMechanism.
    /// </summary>
    internal interface IStreamSource
    {
        string GetMechanism();
        bool HasInitialResponse();
        byte[] ProcessToken(SaslStatus status, byte[] token);
        bool IsEstablished();
    }

    /// <summary>
    /// IHashVerifier checks a whole byte array, whereas IBlockVerifier checks a slice given by
    /// offset and count; IEngineControl takes one of each through SetHashVerifier and
    /// SetBlockVerifier.
    /// </summary>
    internal interface IHashVerifier
    {
        bool Verify(byte[] hash);
    }

    /// <summary>
    /// GetHandles returns an IHandleSet, which exposes three ValueFormatter values.
    /// </summary>
    internal interface IHandleProvider
    {
        IHandleSet GetHandles();
    }

    /// <summary>
    /// PrivateKeyInfo appears in an interface base list, so it must itself be an interface; the
    /// same holds for CertificateObject in IHandleWriter, IContextWriter and ICertStoreSource.
    /// </summary>
    internal interface ICertContextProvider : IHandleProvider, PrivateKeyInfo, IRawBytesProvider
    {
        ValueFormatter GetContext();
    }

    /// <summary>
    /// Shares PrivateKeyInfo and IRawBytesProvider with ICertContextProvider but adds
    /// IContextReader in place of IHandleProvider.
    /// </summary>
    internal interface IContextSource : PrivateKeyInfo, IRawBytesProvider, IContextReader
    {
        ValueFormatter GetSource();
    }

    internal interface IRawBytesProvider
    {
        byte[] GetRawBytes();
    }

    internal interface IContextReader
    {
        ValueFormatter ReadContext();
    }

    internal interface IHandleSet
    {
        ValueFormatter GetFirstValue();
        ValueFormatter GetSecondValue();
        ValueFormatter GetThirdValue();
    }

    internal interface IHandleWriter : IHandleProvider, CertificateObject, IRawBytesProvider
    {
        ValueFormatter GetHandle();
    }

    internal interface IContextWriter : CertificateObject, IRawBytesProvider, IContextReader
    {
        ValueFormatter GetWrittenContext();
    }

    /// <summary>
    /// Restating PrivateKeyInfo, IRawBytesProvider and IContextReader, already inherited through
    /// IContextSource, changes nothing. A class implementing both this and IHandleSet satisfies the
    /// three shared getter names with one method each unless it uses explicit interface
    /// implementation.
    /// </summary>
    internal interface IContextFull : IContextSource, PrivateKeyInfo, IRawBytesProvider, IContextReader
    {
        ValueFormatter GetFirstValue();
        ValueFormatter GetSecondValue();
        ValueFormatter GetThirdValue();
        ValueFormatter GetFourthValue();
        ValueFormatter GetFifthValue();
        ValueFormatter GetSixthValue();
    }

    internal interface IKeyInfo
    {
        string[] GetNames();
        bool IsValid();
    }

    /// <summary>
    /// Most values come in Set and Get pairs, while IsLoaded and IsModified have no setters.
    /// </summary>
    internal interface IConfigStore
    {
        void SetPath(string path);
        string GetPath();
        void SetFlags(int flags);
        int GetFlags();
        void SetMode(int mode);
        int GetMode();
        void SetTimeout(int timeout);
        int GetTimeout();
        void SetEnabled(bool enabled);
        bool IsEnabled();
        bool IsLoaded();
        bool IsModified();
        void SetCertificate(Certificate certificate);
        Certificate GetCertificate();
    }

    /// <summary>
    /// Each LPWStr attribute marshals its string as a pointer to a null-terminated UTF-16 string
    /// when the struct crosses to native code, and since a C# struct is sequential by default,
    /// field order fixes the layout native code sees.
    /// </summary>
    internal struct CryptProviderInfo
    {
        [MarshalAs(UnmanagedType.LPWStr)]
        public string Name;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string DisplayName;
        public uint Type;
        /// <summary>
        /// A Guid is 16 bytes and is laid out in place, not as a pointer.
        /// </summary>
        public Guid Id;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string Path;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string ExtraName;
        public uint Flags;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string Description;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string Value;
    }

    /// <summary>
    /// IntPtr is pointer-sized, so this struct is 8 bytes in a 32-bit process and 16 in a 64-bit
    /// one.
    /// </summary>
    internal struct NativePair
    {
        public IntPtr First;
        public IntPtr Second;
    }

    /// <summary>
    /// A single IntPtr, so it is 4 bytes in a 32-bit process and 8 in a 64-bit one, the same layout
    /// as a bare handle.
    /// </summary>
    internal struct NativeHandle
    {
        public IntPtr Handle;
    }

    /// <summary>
    /// Shares IChainSource with ICertLookup, so both also supply a Chm through GetChain.
    /// </summary>
    internal interface ICertStoreSource : CertificateObject, IRawBytesProvider, IChainSource
    {
        Chy GetStore();
    }

    internal interface ICertLookup : PrivateKeyInfo, IRawBytesProvider, IChainSource
    {
        ValueFormatter GetIdentifier();
    }

    internal interface IIdentifierProvider
    {
        int GetIdentifier();
    }

    internal interface IChainSource
    {
        Chm GetChain();
    }

    /// <summary>
    /// Same parameter shape as Stream.Read: a buffer, a start offset and a count, returning an int.
    /// </summary>
    internal interface IBlockReader
    {
        int Read(byte[] buffer, int offset, int count);
    }

    /// <summary>
    /// Each multi-byte write has a second form with the Le suffix and the same parameter. The 8-
    /// and 16-bit writers take int, so values outside the written width are not rejected by the
    /// signature.
    /// </summary>
    internal interface IPrimitiveWriter
    {
        void WriteInt8(int value);
        void WriteInt16(int value);
        void WriteUInt16(int value);
        void WriteInt32(int value);
        void WriteInt64(long value);
        void WriteSingle(float value);
        void WriteDouble(double value);
        void WriteInt16Le(int value);
        void WriteUInt16Le(int value);
        void WriteInt32Le(int value);
        void WriteInt64Le(long value);
        void WriteSingleLe(float value);
        void WriteDoubleLe(double value);
        void WriteBytes(byte[] value);
        /// <summary>
        /// The only writer member that returns a value and the only one that takes an Encoding.
        /// </summary>
        int WriteString(string value, System.Text.Encoding encoding);
    }

    /// <summary>
    /// The 8- and 16-bit reads return int, wider than the value read; ReadBytes and ReadString take
    /// the count or length to consume.
    /// </summary>
    internal interface IPrimitiveReader
    {
        bool ReadBoolean();
        int ReadInt8();
        int ReadInt16();
        int ReadUInt16();
        int ReadInt32();
        long ReadInt64();
        float ReadSingle();
        double ReadDouble();
        int ReadInt16Le();
        int ReadUInt16Le();
        int ReadInt32Le();
        long ReadInt64Le();
        float ReadSingleLe();
        double ReadDoubleLe();
        byte[] ReadBytes(int count);
        string ReadString(int length, System.Text.Encoding encoding);
    }

    internal interface IBlockVerifier
    {
        bool Verify(byte[] buffer, int offset, int count);
    }

    /// <summary>
    /// ReadChunk takes a buffer and an offset but no count, so how much it writes is left to the
    /// implementation.
    /// </summary>
    internal interface IStreamProcessor2
    {
        int Process(byte[] buffer, int offset, int count);
        int ReadChunk(byte[] buffer, int offset);
        void Flush();
        void Reset();
        void Skip(int count);
        int GetPosition();
    }

    /// <summary>
    /// Settings are passed one by one, including host, user, password, realm, port, domain,
    /// service, key, timeout, a CData.Sql ILogger and the two verifier interfaces; lifecycle steps
    /// such as Start, Connect, Wait, Abort, Reset, Close and Disconnect are separate calls, with
    /// GetState, GetResult and GetLastError reporting back.
    /// </summary>
    internal interface IEngineControl
    {
        string GetConfig(string name);
        void SetEnabled(bool enabled);
        void SetMode(int mode);
        void Configure(int mode, string first, string second, string third);
        void SetHost(string host);
        void SetLogger(global::CData.Sql.ILogger logger);
        void SetUser(string user);
        void SetHashVerifier(IHashVerifier verifier);
        void SetBlockVerifier(IBlockVerifier verifier);
        void SetKey(byte[] key);
        void SetPassword(string password);
        void SetRealm(string realm);
        void SetPort(int port);
        void SetDomain(string domain);
        void SetService(string service);
        void SetTimeout(int timeout);
        bool IsConnected();
        void SetSecure(bool secure);
        void Start();
        int GetState();
        void Connect();
        void Disconnect();
        void Send(string data);
        void Wait(int timeout);
        void Abort();
        void Reset();
        int GetResult();
        void Close();
        string GetLastError();
        void Write(byte[] buffer, int offset, int count);
    }

    internal interface IMessageSink
    {
        void OnMessage(int code, string message);
    }

    /// <summary>
    /// Initialize and Configure take the same parameters in the same order, except that Initialize
    /// adds a trailing domain string. LoadData is overloaded for byte[] and string input, both
    /// returning CertificateData.
    /// </summary>
    internal interface ISessionHost
    {
        void Initialize(string name, int mode, int flags, int timeout, Certificate certificate, CertificateData data, AttributeList attributes, string host, int port, string user, string domain);
        void Register(CBe item);
        void Remove(string name);
        CertificateData LoadData(string name, byte[] data);
        CertificateData LoadData(string name, string data);
        byte[] GetBytes(string name);
        Certificate[] GetCertificates(string name);
        IntPtr GetHandle();
        int GetCount();
        string Lookup(string name, string key);
        bool Contains(string name);
        string Resolve(string name);
        PrivateKeyInfo GetPrivateKey(string name, string password);
        string Encode(string name, byte[] data);
        CertificateObject GetCertificateObject(string name, byte[] data);
        void Import(string path, string password, string name, int flags);
        void ImportBytes(byte[] data, string password, string name, int flags);
        void Configure(string name, int mode, int flags, int timeout, Certificate certificate, CertificateData data, AttributeList attributes, string host, int port, string user);
        void Store(int type, byte[] data, string name);
        void Close();
        void SetHandle(IntPtr handle);
        string Format(byte[] data, long length, int offset, int flags, string name);
        System.Collections.Hashtable GetProperties();
    }

    /// <summary>
    /// Is what IValueStore.SetStream receives, and receives its own IStreamBuffer through
    /// SetBuffer. GetState, SetState and GetContext use object, so callers must cast.
    /// </summary>
    internal interface IDataStream
    {
        bool IsOpen();
        int Read(byte[] buffer, int offset, int count);
        void Write(byte[] buffer, int offset, int count);
        void WriteWithFlags(byte[] buffer, int offset, int count, int flags);
        object GetState();
        object GetContext();
        void SetBuffer(IStreamBuffer buffer);
        void SetHost(string host);
        void SetName(string name);
        void SetSecure(bool secure);
        void SetCertificate(Certificate certificate);
        void SetState(object state);
        void SetTimeout(int timeout);
        void SetCache(EntryCache cache);
        void SetClient(bool client);
        void SetValidate(bool validate);
        void SetHandler(y handler);
        void Close();
        void SetBlocking(bool blocking);
    }

    internal interface IBufferStream
    {
        void Append(byte[] buffer, int offset, int count);
        byte[] ToArray();
        long GetLength();
    }

    internal interface IPozListSink
    {
        void Accept(IPropertyBag[] items);
    }

    internal interface IReportSink2
    {
        void Report(int code, string message);
        void ReportEntry(string first, string second, string third);
        void ReportPair(string name, string value);
    }

    /// <summary>
    /// Route delivers matches to an IPozListSink through Accept, while Find returns the
    /// IPropertyBag array directly for the same path and properties arguments.
    /// </summary>
    internal interface IPozRouter
    {
        void Route(string path, IPropertyBag properties, IPozListSink sink);
        IPropertyBag[] Find(string path, IPropertyBag properties);
    }

    /// <summary>
    /// IFileSink declares exactly the same thirteen members, yet the two are distinct types, so an
    /// instance of one is usable as the other only if its class implements both.
    /// </summary>
    internal interface IRecordWriter
    {
        void BeginRecord(string name);
        void EndRecord(string name);
        void WriteField(string name, string value, string type, bool quoted);
        void WriteComment(string text);
        void WriteError(int code, string message);
        void WriteArray(string name, string[] values);
        void WriteName(string name);
        void WriteValue(string value);
        void WriteRaw(string text);
        void WriteAttribute(string name, string value);
        void WriteElement(string name, string value, string type, bool quoted);
        void WriteProperty(string name, string value);
        void WriteText(string text);
    }

    /// <summary>
    /// IDiagnosticSink has the same pair of int and string signatures under the names OnWarning and
    /// OnError.
    /// </summary>
    internal interface IMessageWriter2
    {
        void WriteError(int code, string message);
        void WriteWarning(int code, string message);
    }

    internal interface IValueProvider
    {
        object GetFirst();
        object GetSecond();
        object GetThird();
    }

    internal interface ILongWriter
    {
        void WriteLine(int level, string message);
        void WriteProgress(long bytes, int percent);
    }

    internal interface IFileSink
    {
        void BeginRecord(string name);
        void EndRecord(string name);
        void WriteField(string name, string value, string type, bool quoted);
        void WriteComment(string text);
        void WriteError(int code, string message);
        void WriteArray(string name, string[] values);
        void WriteName(string name);
        void WriteValue(string value);
        void WriteRaw(string text);
        void WriteAttribute(string name, string value);
        void WriteElement(string name, string value, string type, bool quoted);
        void WriteProperty(string name, string value);
        void WriteText(string text);
    }

    /// <summary>
    /// Write adds flags and mode to the usual buffer, offset and count; OnError takes an
    /// Http2Exception like IValueStore.OnError, and SetEof is a call separate from Close.
    /// </summary>
    internal interface IStreamBuffer
    {
        int Read(byte[] buffer, int offset, int count);
        void Write(byte[] buffer, int offset, int count, int flags, int mode);
        void SetData(byte[] data);
        void OnError(Http2Exception error);
        void Reset();
        void SetEof(bool eof);
        void Close();
    }

    /// <summary>
    /// Both overloads take an int code; only one also carries a message.
    /// </summary>
    internal interface IOutputWriter
    {
        void Write(int code, string message);
        void Write(int code);
    }

    internal interface IDiagnosticSink
    {
        void OnWarning(int code, string message);
        void OnError(int code, string message);
    }

    internal interface IChunkWriter
    {
        void WriteChunk(byte[] buffer, int offset, int count);
    }

    /// <summary>
    /// Begin takes a count, and Add and AddData each address an entry by index, AddData also
    /// passing a name and raw bytes.
    /// </summary>
    internal interface IRecordSink
    {
        void Begin(int count);
        void Add(int index, string value);
        void AddData(int index, string name, byte[] data);
    }

    internal interface IFlushable2
    {
        void Write(byte[] data, string name, int flags);
        void Report(int code, string message);
        void Flush();
    }

    /// <summary>
    /// Buffer points at UTF-16 code units, since C# char is 16 bits. Under the default layout the
    /// struct is 16 bytes in a 32-bit process and 24 in a 64-bit one, where 4 bytes of padding
    /// after the three 4-byte fields align the pointer to 8.
    /// </summary>
    internal struct NativeCharBuffer
    {
        public int Size;
        public uint Length;
        public uint Capacity;
        public unsafe char* Buffer;
    }

    /// <summary>
    /// Pointer fields need the unsafe compiler option and are not tracked by the garbage collector,
    /// so the memory they point to must stay valid by other means for as long as the struct is
    /// used.
    /// </summary>
    internal struct NativeBlobInfo
    {
        internal unsafe byte* Data;
        internal int Length;
        internal unsafe CRYPT_BLOB* Blob;
    }

    /// <summary>
    /// Items is a pointer to pointers, so Items[i] yields a void*. The struct is 16 bytes in a
    /// 32-bit process and 24 in a 64-bit one, the three ints taking 12 bytes before padding aligns
    /// Items.
    /// </summary>
    internal struct NativeVoidPtrList
    {
        internal int Size;
        internal int Count;
        internal int Flags;
        internal unsafe void** Items;
    }

    /// <summary>
    /// CRYPT_ALGORITHM_IDENTIFIER is embedded by value, so its whole size sits between Handle and
    /// Parameters, and any change to that type shifts every later field.
    /// </summary>
    internal struct NativeAlgorithmInfo
    {
        internal int Size;
        internal int Flags;
        internal IntPtr Handle;
        internal CRYPT_ALGORITHM_IDENTIFIER Algorithm;
        internal unsafe void* Parameters;
        internal int KeyLength;
        internal int Reserved;
    }

    /// <summary>
    /// 12 bytes in a 32-bit process and 16 in a 64-bit one: two 4-byte ints and then the pointer,
    /// which already falls on an 8-byte boundary.
    /// </summary>
    internal struct NativeSizedPtr
    {
        public int Size;
        public int Flags;
        public unsafe void* Pointer;
    }

    /// <summary>
    /// Each char* is followed by an int named for its length. On 64-bit, 4 bytes of padding follow
    /// FirstLength and SecondLength so the next pointer starts on an 8-byte boundary, giving 48
    /// bytes; on 32-bit there is no padding and the size is 28.
    /// </summary>
    internal struct NativeStringSet
    {
        public unsafe char* First;
        public int FirstLength;
        public unsafe char* Second;
        public int SecondLength;
        public unsafe char* Third;
        public int ThirdLength;
        public int Flags;
    }

    /// <summary>
    /// AnsiName is an sbyte pointer to 8-bit characters while Name is a char pointer to UTF-16
    /// units, so they need different conversions, such as Marshal.PtrToStringAnsi versus
    /// Marshal.PtrToStringUni; CRYPT_BLOB is embedded by value at the end.
    /// </summary>
    internal struct NativeBlobHeader
    {
        public int Size;
        public unsafe sbyte* AnsiName;
        public unsafe char* Name;
        public int Flags;
        public int Type;
        public CRYPT_BLOB Blob;
    }

    /// <summary>
    /// Elements is a ChainInfo**, so Elements[i] is itself a pointer that must be dereferenced
    /// again to reach a ChainInfo; CERT_TRUST_STATUS is embedded by value.
    /// </summary>
    internal struct NativeTrustChain
    {
        public int Size;
        public CERT_TRUST_STATUS TrustStatus;
        public int ElementCount;
        public unsafe ChainInfo** Elements;
    }

    /// <summary>
    /// Mixes typed pointers, an IntPtr and an embedded CERT_TRUST_STATUS, so its size changes with
    /// process bitness; ExtendedErrorInfo is a char pointer, so any text it refers to is UTF-16.
    /// </summary>
    internal struct NativeCertContext
    {
        public int Size;
        public unsafe CERT_CONTEXT* CertContext;
        public CERT_TRUST_STATUS TrustStatus;
        public IntPtr RevocationInfo;
        public unsafe PolicyParameters* IssuanceUsage;
        public unsafe PolicyParameters* ApplicationUsage;
        public unsafe char* ExtendedErrorInfo;
    }
}
