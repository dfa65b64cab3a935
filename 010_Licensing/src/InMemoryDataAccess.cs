using System;
using System.Data;
using System.Data.SqlTypes;
using System.Data.Common;
using EvdeFen.Sql;

namespace Licensing
{
internal class InMemoryDataAccess : IDataAccess
{
  private HiveConnection connection;
  private IDataAccess next;
  private TableRegistry tables;

  public InMemoryDataAccess(IDataConnection dataConnection, IDataAccess nextAccess)
  {
    // The connection must be a HiveConnection, or this cast throws InvalidCastException.
    this.connection = (HiveConnection) dataConnection;
    this.next = nextAccess;
    this.tables = new TableRegistry();
  }

  ///
  ///Returns the database specific options.
  ///
  ///The database specific options.
  public DbOption GetDbOption()
  {
    return this.connection.GetDbOptions();
  }

  ///
  ///Get auto commit mode.
  ///
  ///True if #GetNext() is null.
  public bool GetAutoCommit()
  {
    // Without a next layer, this store always reports auto-commit as on.
    if (this.next != null) {
      return this.next.GetAutoCommit();
    } else {
      return true;
    }
  }

  ///
  ///Set auto commit mode.
  ///
  ///True to set the auto commit mode.
  public void SetAutoCommit(bool bHold)
  {
    // Without a next layer, transaction and mode calls are silently ignored.
    if (this.next != null) {
      this.next.SetAutoCommit(bHold);
    }
  }

  ///
  ///Begin a transaction.
  ///
  public void BeginTransaction()
  {
    if (this.next != null) {
      this.next.BeginTransaction();
    }
  }

  ///
  ///Commit a transaction.
  ///
  public void CommitTransaction()
  {
    if (this.next != null) {
      this.next.CommitTransaction();
    }
  }

  ///
  ///Rollback a transaction.
  ///
  public void RollbackTransaction()
  {
    if (this.next != null) {
      this.next.RollbackTransaction();
    }
  }

  ///
  ///Get the transaction isolation level.
  ///
  ///0 when #GetNext() is null.
  public int GetIsolationLevel()
  {
    // Returns 0 when there is no next layer.
    if (this.next != null) {
      return this.next.GetIsolationLevel();
    } else {
      return 0;
    }
  }

  ///
  ///Set the transaction isolation level.
  ///
  ///The transaction isolation level to set.
  ///
  public void SetIsolationLevel(int nLevel)
  {
    if (this.next != null) {
      this.next.SetIsolationLevel(nLevel);
    }
  }

  ///
  ///Reset all metadata caches.
  ///
  public void Reset()
  {
  }

  ///
  ///Returns an array of String objects representing catalogs.
  ///
  ///An array of String objects representing catalogs.
  public string[] GetCatalogs()
  {
    if (this.next != null) {
      return this.next.GetCatalogs();
    } else {
      return new string[0];
    }
  }

  ///
  ///Returns an array of SchemaInfos in the specified catalog.
  ///
  ///Current catalog.
  ///An array of SchemaInfos.
  public SchemaInfo[] GetSchemas(string sCatalog)
  {
    if (this.next != null) {
      return this.next.GetSchemas(sCatalog);
    } else {
      return new SchemaInfo[0];
    }
  }

  ///
  ///Returns an array of TableInfos in the current catalog.
  ///
  ///The catalog for which to get the tables for.
  ///The schema for which to get the tables for.
  ///The table pattern for which to get the tables for.
  ///An array of TableInfos. If no data available, returns an empty array.
  public TableInfo[] GetTables(string sCatalog, string sSchema, string sTablePattern)
  {
    if (this.next != null) {
      return this.next.GetTables(sCatalog, sSchema, sTablePattern);
    } else {
      return new TableInfo[0];
    }
  }

  ///
  ///Returns an array of views in the current catalog.
  ///
  ///The catalog for which to get the views for. All catalogs if sCatalog is null.
  ///The schema for which to get the views for.
  ///The view pattern for which to get the views for.
  ///An array of TableInfos with view's schema. If no data available, returns an empty array.
  public TableInfo[] GetViews(string sCatalog, string sSchema, string sViewPattern)
  {
    if (this.next != null) {
      return this.next.GetViews(sCatalog, sSchema, sViewPattern);
    } else {
      return new TableInfo[0];
    }
  }

  ///
  ///Returns an array of columns in the current catalog.
  ///
  ///The catalog for which to get the columns for.
  ///The schema for which to get the columns for.
  ///The table for which to get the columns for.
  ///An array of ColumnInfos. If no data available, returns an empty array.
  public ColumnInfo[] GetColumns(string sCatalog, string sSchema, string sTable)
  {
    // Column lookups use the in-memory tables only and are never passed on to the next layer,
    // unlike the other catalog calls.
    InMemoryTable table = this.LookupTable(new SqlTable(sCatalog, sSchema, sTable), false);
    if (table == null) {
      return new ColumnInfo[0];
    }
    return table.GetColumns();
  }

  ///
  ///Returns an array of IndexInfos in the current catalog.
  ///
  ///The catalog for which to get the indexes for.
  ///The schema for which to get the indexes for.
  ///The table for which to get the indexes for.
  ///An array of IndexInfos. If no data available, returns an empty array.
  public IndexInfo[] GetIndexes(string sCatalog, string sSchema, string sTable)
  {
    if (this.next != null) {
      return this.next.GetIndexes(sCatalog, sSchema, sTable);
    } else {
      return new IndexInfo[0];
    }
  }

  ///
  ///Returns an array of SpInfos in the current catalog.
  ///
  ///The catalog for which to get the procedures for.
  ///The schema for which to get the procedures for.
  ///The procedure pattern for which to get the procedures for.
  ///An array of SpInfos. If no data available, returns an empty array.
  public SpInfo[] GetProcedures(string sCatalog, string sSchema, string sProcedurePattern)
  {
    if (this.next != null) {
      return this.next.GetProcedures(sCatalog, sSchema, sProcedurePattern);
    } else {
      return new SpInfo[0];
    }
  }

  ///
  ///Returns an array of SpParameterInfos for specified procedure in the current catalog.
  ///
  ///The catalog for which to get the procedure-parameters for.
  ///The schema for which to get the procedure-parameters for.
  ///The procedure pattern for which to get the procedure-parameters for.
  ///An array of SpParameterInfos. If no data available, returns an empty array.
  public SpParameterInfo[] GetProcedureParameters(string sCatalog, string sSchema, string sProcedurePattern)
  {
    if (this.next != null) {
      return this.next.GetProcedureParameters(sCatalog, sSchema, sProcedurePattern);
    } else {
      return new SpParameterInfo[0];
    }
  }

  ///
  ///Prepare a query.
  ///
  ///The query to prepare.
  ///An IResultSet over the query.
  public IResultSet PrepareQuery(SQLQuery query)
  {
    // Returns null when there is no next layer to prepare the query.
    if (this.next != null) {
      return this.next.PrepareQuery(query);
    } else {
      return null;
    }
  }

  ///
  ///Execute a query.
  ///
  ///The query to execute.
  ///The query params specified.
  ///The timeout in seconds.
  ///An IResultSet over the query.
  public IResultSet ExecuteQuery(SQLQuery query, QueryParameterCollection parameters, int nTimeout)
  {
    SqlParser parser = query.GetQuery();
    int nAffected = 0;

    // Only one statement kind is executed, checked in this order. A statement of any other kind,
    // like CREATE TABLE and DROP, returns an affected count of 0.
    if (parser.GetSelect() != null) {
      return this.ExecuteSelect(parser);
    } else if (parser.GetInsert() != null) {
      nAffected = this.ExecuteInsert(parser.GetInsert());
    } else if (parser.GetCreateTable() != null) {
      this.CreateTable(parser.GetCreateTable());
    } else if (parser.GetDrop() != null) {
      this.DropTable(parser.GetDrop());
    }

    return this.CreateAffectedResult(nAffected);
  }

  ///
  ///Test a actually connection.
  ///
  public void TestConnection()
  {
  }

  ///
  ///Connect to the database.
  ///
  public void Connect()
  {
  }

  ///
  ///Disconnect from the database.
  ///
  public void Disconnect()
  {
  }

  ///
  ///Returns the next data access object chained.
  ///
  ///The next data access object. Null if there are not chaind.
  public IDataAccess GetNext()
  {
    return this.next;
  }

  public void ClearTables()
  {
    this.tables.Clear();
  }

  /// <summary>
  /// Returns a copy of the row list, so callers may change the array without affecting the table.
  /// </summary>
  public IPropertyBag[] GetRows(SqlTable sqlTable)
  {
    InMemoryTable table = this.LookupTable(sqlTable, false);
    if (table == null) {
      return new IPropertyBag [0];
    }
    ColumnList<IPropertyBag> rows = table.CopyRows();
    return rows.s ();
  }

  /// <summary>
  /// AddTable registers under the lock, but the existence check in CreateTable runs before the lock
  /// is taken.
  /// </summary>
  private void AddTable(InMemoryTable table)
  {
    lock (syncRoot) {
      this.tables.Register(table);
    }
  }

  private void CreateTable(SqlCreateTableStatement statement)
  {
    SqlTable sqlTable = statement.GetTable();
    // A match here uses the registry's loose rules, so an existing table with the same name but a
    // different schema also counts as existing.
    if (this.tables.Contains(sqlTable)) {
      if (!statement.GetCreateIfNotExists()) {
        // The error is raised only when IF NOT EXISTS is absent. With IF NOT EXISTS, an existing
        // table is left unchanged.
        throw Localizer.a("ExecuteException", "The table [{0}] already exists.", sqlTable.GetName());
      }
      return;
    }

    ColumnList<ColumnInfo> columns = new ColumnList<ColumnInfo> ();
    // Ordinals start at 0 and follow the order of the column definitions.
    int nColumn = 0;
    SqlCollectionEnum<SqlColumnDefinition> enumRCols = statement.GetColumnDefinitions().GetEnumerator();

    try {
      while (enumRCols.MoveNext()) {
        SqlColumnDefinition definition = enumRCols.Current;
        ColumnInfo info = ColumnInfoFactory.G(null, null, sqlTable.GetName(), definition.ColumnName, definition.ColumnSize, nColumn++, definition.GetDataTypeAsRSBType(), definition.IsKey, false, definition.IsNullable ? "true" : "false", "", "", definition.Scale, false, "false", false);
        columns.Add(info);
      }
    } finally {
      if (enumRCols != null)
        enumRCols.Dispose();
    }

    this.AddTable(new InMemoryTable(sqlTable, columns, new ColumnList<IPropertyBag>()));
  }

  private void DropTable(SqlDropStatement statement)
  {
    SqlTable sqlTable = statement.GetTable();

    // Dropping a table that does not exist does nothing and raises no error.
    lock (syncRoot) {
      if (this.tables.Contains(sqlTable)) {
        this.tables.Unregister(sqlTable);
      }
    }
  }

  private IResultSet ExecuteSelect(SqlParser parser)
  {
    SqlQueryStatement select = parser.GetSelect();
    string sTable = select.GetTableName();
    ColumnList<IPropertyBag> rows = new ColumnList<IPropertyBag> ();
    ColumnInfo[] ciAMetadataCheck = null;

    // Get the vector data.
    lock (syncRoot) {
      // The results will not reflect changes after returning.
      InMemoryTable table = this.LookupTable(select.GetTable(), false);

      if (table != null) {
        // Get the copy of vector data.
        rows = table.CopyRows();
        ciAMetadataCheck = table.GetColumns();
      }
    }

    // A missing table yields an empty column set and no rows rather than an error.
    if (ciAMetadataCheck == null) {
      ciAMetadataCheck = new ColumnInfo[0];
    }

    rows = this.FilterRows(rows, select.GetCriteria());

    // The metadata is keyed by the lower-cased table name. Binding and asterisk expansion below
    // resolve columns through this map.
    RenameMap<string, ColumnCollection> columnMap = new RenameMap<string, ColumnCollection>();
    columnMap.X(sTable.ToLower(), new ColumnCollection(ciAMetadataCheck));

    ColumnBinder binder = new ColumnBinder(this.connection);
    binder.Y(parser, columnMap);

    // The asterisk is expanded before the metadata visitor runs, so the visitor sees the concrete
    // column list.
    SqlParser expanded = AsteriskExpander.e(parser, columnMap, null);
    ColumnMetadataVisitor visitor = new ColumnMetadataVisitor(this.connection, binder, null, null, select.GetTableName(), columnMap);
    expanded.GetSelect().Accept(visitor);

    return new ResultSetAdapter(new PagedResultSet(rows, expanded.GetSelect (), this.connection, null));
  }

  private int ExecuteInsert(SqlInsertStatement statement)
  {
    // This option selects the row layout. When it is true, the row holds an index map of
    // lower-cased names plus a positional value list. When it is false, the row holds named
    // properties, and a NULL value is stored as a "null:"-prefixed key set to "true".
    bool bPair = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.UseVectorItemsInBatch, false);

    IPropertyBag row = RowFactory.Y();

    ColumnList<string> columnNames = new ColumnList<string> ();
    if (bPair) {
      row.cm(true);

      OrderedMap indexMap = new OrderedMap();
      NodeList values = new NodeList();

      int nColumn = 0;
      SqlCollectionEnum<SqlColumn> enumCols = statement.GetColumns().GetEnumerator();

      try {
        while (enumCols.MoveNext()) {
          SqlColumn column = enumCols.Current;
          SqlValue value = column.EvaluateValue();

          string cName = column.GetColumnName().ToLower();
          columnNames.Add(cName);
          // Positions count from 0 in statement order. For example, INSERT (A, B) maps "a" to 0
          // and "b" to 1, with values at the same positions.
          indexMap.q(cName, nColumn++);

          if (SqlValueType.NULL == value.GetValueType()) {
            values.Add(null);
          } else {
            string _cnvVal = value.GetValueAsString(null);
            values.Add(_cnvVal);
          }
        }
      } finally {
        if (enumCols != null)
          enumCols.Dispose();
      }

      row.SetTable(indexMap);
      row.SetList(values);
    } else {
      SqlCollectionEnum<SqlColumn> enumCols2 = statement.GetColumns().GetEnumerator();

      try {
        while (enumCols2.MoveNext()) {
          SqlColumn column = enumCols2.Current;
          SqlValue value = column.EvaluateValue();

          string cName = ExpressionUtil.qt(column.GetColumnName(), true);

          if (SqlValueType.NULL == value.GetValueType()) {
            row.Lm("null:" + cName, "true");
            columnNames.Add(cName);
          } else {
            string _cnvVal = value.GetValueAsString(null);
            row.Lm(cName, _cnvVal);
            columnNames.Add(cName);
          }
        }
      } finally {
        if (enumCols2 != null)
          enumCols2.Dispose();
      }
    }

    // Insert this vector.
    lock (syncRoot) {
      InMemoryTable table = this.LookupTable(statement.GetTable(), true);
      table.AddColumnNames(columnNames);
      table.AddRow(row);
    }

    // An insert always reports exactly one affected row.
    return 1;
  }

  /// <summary>
  /// When bCreate is true, a missing table is registered with no columns and an empty row list.
  /// Callers that create must hold syncRoot.
  /// </summary>
  private InMemoryTable LookupTable(SqlTable sqlTable, bool bCreate)
  {
    if (this.tables.Contains(sqlTable)) {
      return this.tables.FindTable(sqlTable);
    }
    if (!bCreate) {
      return null;
    }

    InMemoryTable table = new InMemoryTable(sqlTable, null, new ColumnList<IPropertyBag> ());
    this.tables.Register(table);
    return table;
  }

  private ResultSetBase CreateAffectedResult(int nAffected)
  {
    ResultSetBase w = new RowCountResult(nAffected);
    return w;
  }

  private ColumnList<IPropertyBag> FilterRows(ColumnList<IPropertyBag> rows, SqlConditionNode criteria)
  {
    ColumnList<IPropertyBag> filtered = new ColumnList<IPropertyBag> ();

    NameEnumerator<IPropertyBag> enumber = rows.M();
    try {
      while (enumber.MoveNext()) {
        IPropertyBag row = enumber.Current;
        if (this.Matches(row, criteria)) {
          filtered.Add(row);
        }
      }
    } finally {
      if (enumber != null)
        enumber.Dispose();
    }

    return filtered;
  }

  private bool Matches(IPropertyBag row, SqlExpression expression)
  {
    // And and Or conditions recurse into both sides with short-circuit evaluation. A condition
    // with any other operator falls through and matches.
    if (expression is SqlCondition) {
      if (((SqlCondition) expression).GetLogicOp() == SqlLogicalOperator.And) {
        return this.Matches(row, ((SqlCondition) expression).GetLeft()) && this.Matches(row, ((SqlCondition) expression).GetRight());
      }
      if (((SqlCondition) expression).GetLogicOp() == SqlLogicalOperator.Or) {
        return this.Matches(row, ((SqlCondition) expression).GetLeft()) || this.Matches(row, ((SqlCondition) expression).GetRight());
      }
    } else if (expression is SqlCriteria) {
      SqlCriteria criteria = (SqlCriteria) expression;

      if (criteria.GetLeft() is SqlFormulaColumn || criteria.GetRight() is SqlFormulaColumn) {
        throw Localizer.a("", "This query expression is not supported.");
      }

      string expr;

      try {
        // A right operand that is missing, or that throws while being evaluated, leaves expr null,
        // and the criterion then matches only rows that lack a value for the column.
        expr = (criteria.GetRight() == null) ? null : (criteria.GetRight().Evaluate().GetValueAsString((string) null));
      } catch (Exception ) {
        expr = null;
      }

      // The column name is normalized the same way ExecuteInsert normalizes it when storing a
      // value, so that lookups by name find the stored keys.
      string name = ExpressionUtil.qt(criteria.GetResolvedLeftName(), true);

      string exVal = null;
      try {
        exVal = row.OH(name);
      } catch (LogException ) {
      }

      // With no comparison value, the test reduces to checking that the row has no value under
      // this name.
      if (expr == null) {
        return (exVal == null);
      }

      return StringUtil2.e(expr, exVal);
    }

    // Null criteria and any expression that is neither a condition nor a criterion match every
    // row, so a SELECT without a WHERE clause returns all rows.
    return true;
  }

  /// <summary>
  /// This lock is static, so every instance shares one lock. Changes to any table are serialized
  /// across all connections, but each registry stays per instance.
  /// </summary>
  private static object syncRoot = new object();

  public static string StripDmlSuffix(string sSrc)
  {
    // Only one suffix is removed, and the checks run in this order. For example, "T@INSERT"
    // becomes "T", while "T@INSERT@UPDATE" becomes "T@INSERT".
    if (sSrc.EndsWith("@INSERT")) {
      return StringUtil2.i(sSrc, 0, sSrc.Length - "@INSERT".Length);
    }
    if (sSrc.EndsWith("@UPDATE")) {
      return StringUtil2.i(sSrc, 0, sSrc.Length - "@UPDATE".Length);
    }
    if (sSrc.EndsWith("@DELETE")) {
      return StringUtil2.i(sSrc, 0, sSrc.Length - "@DELETE".Length);
    }
    if (sSrc.EndsWith("@UPSERT")) {
      return StringUtil2.i(sSrc, 0, sSrc.Length - "@UPSERT".Length);
    }
    return sSrc;
  }

  internal sealed class TableRegistry
  {

    public bool Contains(SqlTable sqlTable)
    {
      if (sqlTable == null) {
        return false;
      }

      // Find an table. Allow matching sub set items of search keys.
      // Example: -x foo --- match -x./*/* or -x/y/* or -x/y/z.
      //          -x/y --- match -x/y/* or -x/y/z
      //          -x/y/z --- match -x/y/z
      NameEnumerator<InMemoryTable> enumer = this.items.M();

      try {
        while (enumer.MoveNext()) {
          InMemoryTable table = enumer.Current;
          if (this.MatchesExactly(table.GetTable(), sqlTable)) {
            return true;
          }
        }
      } finally {
        if (enumer != null)
          enumer.Dispose();
      }

      enumer = this.items.M();

      try {
        while (enumer.MoveNext()) {
          InMemoryTable table = enumer.Current;

          if (ExpressionUtil.qD(table.GetTable().GetName(), sqlTable.GetName())) {
            return true;
          }
        }
      } finally {
        if (enumer != null)
          enumer.Dispose();
      }

      return false;
    }

    public InMemoryTable FindTable(SqlTable sqlTable)
    {
      if (sqlTable == null) {
        return null;
      }

      // Find an table. Allow matching sub set items of search keys.
      // Example: -x foo --- match -x.foo.* or -x.foo.bar, also HOME.foo.bar.
      //          -x.foo --- match -x.foo.* or -x.foo.bar
      //          -x.foo.bar --- match -x.foo.bar
      NameEnumerator<InMemoryTable> enumer = this.items.M();

      try {
        while (enumer.MoveNext()) {
          InMemoryTable table = enumer.Current;
          if (this.MatchesExactly(table.GetTable (), sqlTable)) {
            return table;
          }
        }
      } finally {
        if (enumer != null)
          enumer.Dispose();
      }

      enumer = this.items.M();

      try {
        while (enumer.MoveNext()) {
          InMemoryTable table = enumer.Current;

          if (ExpressionUtil.qD(table.GetTable().GetName(), sqlTable.GetName())) {
            return table;
          }
        }
      } finally {
        if (enumer != null)
          enumer.Dispose();
      }

      return null;
    }

    public void Register(InMemoryTable table)
    {
      this.items.Add(table);
    }

    public void Unregister(SqlTable sqlTable)
    {
      if (sqlTable == null) {
        return;
      }

      int nIndex = -1;

      // Search exact metadata.
      for (int i = 0; i < this.items.K(); i++) {
        if (this.MatchesExactly(this.items.LN(i).GetTable(), sqlTable)) {
          nIndex = i;
          break;
        }
      }

      // Search partialy-matching metadata.
      if (nIndex == -1) {
        for (int i = 0; i < this.items.K(); i++) {
          if (ExpressionUtil.qD(this.items.LN(i).GetTable().GetName(), sqlTable.GetName())) {
            nIndex = i;
            break;
          }
        }
      }

      if (nIndex == -1) {
        return;
      }

      this.items.RemoveAt(nIndex);
    }

    public void Clear()
    {
      this.items.Clear();
    }

    private bool MatchesExactly(SqlTable first, SqlTable second)
    {
      if (!ExpressionUtil.qD(first.GetCatalog(), second.GetCatalog())) {
        return false;
      }
      if (!ExpressionUtil.qD(first.GetSchema(), second.GetSchema())) {
        return false;
      }
      if (!ExpressionUtil.qD(first.GetName(), second.GetName())) {
        return false;
      }
      return true;
    }

    private ColumnList<InMemoryTable> items = new ColumnList<InMemoryTable> ();
  }
}

internal sealed class InMemoryTable
{
  private SqlTable table;
  private ColumnCollection columns;
  private ColumnList<IPropertyBag> rows;

  public InMemoryTable(SqlTable sqlTable, ColumnList<ColumnInfo> columnList, ColumnList<IPropertyBag> rowList)
  {
    this.table = sqlTable;
    if (columnList != null) {
      this.columns = new ColumnCollection(columnList.s());
    } else {
      this.columns = null;
    }
    this.rows = rowList;
  }

  public void AddColumnNames(ColumnList<string> names)
  {
    if (names == null) {
      return;
    }

    // Tables created implicitly by an insert start without columns. The first call to this method
    // creates the collection.
    if (this.columns == null) {
      this.columns = new ColumnCollection();
    }

    bool modified = false;
    NameEnumerator<string> enumer = names.M();

    try {
      while (enumer.MoveNext()) {
        string st = enumer.Current;
        // Names that are already present are skipped, so repeated inserts with the same columns do
        // not create duplicate entries.
        if (!((ListBase<ColumnInfo>) this.columns).V(st)) {
          this.columns.s(new ColumnInfo(st, st));
          modified = true;
        }
      }
    } finally {
      if (enumer != null)
        enumer.Dispose();
    }

    // The collection is refreshed only when a column was actually added.
    if (modified) {
      this.columns.q();
    }
  }

  public SqlTable GetTable()
  {
    return this.table;
  }

  public ColumnInfo[] GetColumns()
  {
    ColumnList<ColumnInfo> columnList = new ColumnList<ColumnInfo> ();

    // Declared or merged columns take precedence. Only a table without a column collection falls
    // back to the keys of its first row, and a table with no rows returns an empty array.
    if (this.columns != null) {
      return this.columns.s();
    }

    if (this.rows.K() > 0) {
      // Take the first vector to see what columns it contains.
      string[] keys = this.rows.LN(0).GetKeys ();

      for (int i = 0; i < keys.Length; i++) {
        string s = keys[i];
        ColumnInfo ci = new ColumnInfo (s, s);

        columnList.Add (ci);
      }
    }

    return columnList.d(typeof(ColumnInfo));
  }

  /// <summary>
  /// The copy is shallow: the list is new, but the rows are the same objects.
  /// </summary>
  public ColumnList<IPropertyBag> CopyRows()
  {
    ColumnList<IPropertyBag> copy = new ColumnList<IPropertyBag> ();

    NameEnumerator<IPropertyBag> enumer = this.rows.M();
    try {
      while (enumer.MoveNext()) {
        IPropertyBag row = enumer.Current;

        copy.Add (row);
      }
    } finally {
      if (enumer != null)
        enumer.Dispose();
    }

    return copy;
  }

  public void AddRow(IPropertyBag row)
  {
    this.rows.Add(row);
  }
}

internal sealed class ResultSetAdapter : IResultSet
{
  private PagedResultSet inner;

  public ResultSetAdapter(PagedResultSet resultSet)
  {
    this.inner = resultSet;
  }

  ///
  ///Reads the previous row of the result set. Called initially, the previous row will be the last valid row in a result set.
  ///
  ///Returns true if the previous row is available. Otherwise false.
  public bool Previous()
  {
    return this.inner.Previous();
  }

  ///
  ///Moves the result set to the next row.
  ///
  ///Result true if there is another row available. Otherwise false.
  public bool Next()
  {
    return this.inner.Next();
  }

  ///
  ///Moves the result set to the specified row.
  ///
  ///The row number to go to.
  ///True if there is another row available. Otherwise false.
  public bool Absolute(int nIndex)
  {
    return this.inner.Absolute(nIndex);
  }

  ///
  ///Free all the resources that are held by the current result set.
  ///
  public void Close()
  {
    this.inner.Close();
  }

  ///
  ///Returns an array of ColumnInfos in the result set.
  ///
  ///An array of ColumnInfos.
  public ColumnInfo[] GetMetadata()
  {
    return this.inner.GetMetadata();
  }

  ///
  ///Retrieves the value of the specified column in the current row.
  ///
  ///The index of the column for which to get the value.
  ///The specified column value.
  public object GetValue(int nIndex)
  {
    // The column's declared data type is used, so nIndex must be within the metadata array.
    ColumnInfo[] cnHeaders = this.inner.GetMetadata();
    return this.GetValue(nIndex, cnHeaders[nIndex].GetDataType());
  }

  ///
  ///Retrieves the value of the specified column in the current row.
  ///
  ///The index of the column for which to get the value.
  ///The data type of the value.
  ///The specified column value.
  public object GetValue(int nIndex, int nType)
  {
    return this.inner.GetValue(nIndex, nType);
  }

  ///
  ///Retrieves the number of columns in the result set.
  ///
  ///The number of columns.
  public int GetColumnCount()
  {
    return this.inner.GetColumnCount();
  }

  ///
  ///Retrieve the number of rows affected for bulk operations (insert)
  ///
  ///The rows affected.
  public int GetRowsAffected()
  {
    return this.inner.GetRowsAffected();
  }

  ///
  ///Add next-page checker. Never be called when not supported.
  ///
  ///Next-page checker.
  public void AddNextPageWatcher(INextPageWatcher watcher)
  {
    this.inner.AddNextPageWatcher(watcher);
  }
}

internal class ProviderMarker
{

  ///
  ///Construct an instance.
  ///
  public ProviderMarker()
  {
  }
}

}
