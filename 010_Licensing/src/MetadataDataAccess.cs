/*
 * Answers SELECT queries against a fixed set of virtual sys_ metadata tables (catalogs, schemas,
 * tables, views, columns, keys, indexes, procedures, connection properties, SQL capabilities,
 * query stats, sync status, identity results, options and provider information) without sending
 * them to the data source. GetColumns maps a table name to a column list that is built once under
 * a static lock and shared by all instances. ExecuteQuery binds the query against those columns,
 * reads filter values such as SchemaName or TableName out of the WHERE criteria, and dispatches to
 * one row builder per table. Schema, table, column and procedure patterns are stored in instance
 * fields during ExecuteQuery and read back by the row builders, so they must be assigned before a
 * builder runs. Extra output columns for the table, view and column listings come from option
 * strings parsed into name-to-key mappings, and the same mapping lists feed both the column
 * definitions and the row values.
 */
using System;
using System.Data;
using System.Data.Sql;


namespace Licensing {
/// <summary>
/// Serves the sys_ tables as a data access layer and also answers query evaluation requests; the
/// base proxy is given the connection and null as its second argument, so all real work for
/// metadata tables happens in the overrides below.
/// </summary>
internal class MetadataDataAccess: EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IQueryEvaluation {
/// <summary>
/// Single static lock object for all the lazily built column lists below; every Get...Columns
/// method takes it before checking and filling its list.
/// </summary>
private static object syncRoot = new object();
/// <summary>
/// Static column definitions, one list per sys_ table, each left null until its Get...Columns
/// method first runs and then reused by every instance in the process.
/// </summary>
private static ColumnList<EvdeFen.Sql.ColumnInfo> catalogsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> schemasColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> tablesViewsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> tablesColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> viewsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> tableColumnsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> viewColumnsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> proceduresColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> procedureParametersColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> keyColumnsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> connectionPropsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> sqlInfoColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> queryStatsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> syncStatusColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> identityColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> indexesColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> optionsColumns;
private static ColumnList<EvdeFen.Sql.ColumnInfo> informationColumns;
/// <summary>
/// Extra output columns parsed from the Customized... options; null until the matching Ensure...
/// method runs, after which the parsed list, possibly empty, is kept for the life of the process.
/// </summary>
private static ColumnList<ColumnMapping> tableColumnMappings;
private static ColumnList<ColumnMapping> viewColumnMappings;
private static ColumnList<ColumnMapping> tableMappings;
private static ColumnList<ColumnMapping> viewMappings;
/// <summary>
/// Union of the table and view mappings, assigned inside GetTablesViewsColumns and used there to
/// append the extra sys_tablesviews columns.
/// </summary>
private static ColumnList<ColumnMapping> tableViewMappings;
/// <summary>
/// Per-instance pattern values taken from the WHERE criteria in ExecuteQuery and read later in the
/// same call by the List... row builders to apply pattern filtering through F.
/// </summary>
private string schemaPattern;
private string tablePattern;
private string columnPattern;
private string procedurePattern;
/// <summary>
/// Stays null when the constructor receives a connection that is not a HiveConnection; most row
/// builders call members on it directly.
/// </summary>
private HiveConnection connection;
/// <summary>
/// Optional source of data type names; ListColumnRows falls back to QA.o when this is null or
/// yields a name for which ExpressionUtil.qV holds.
/// </summary>
private EvdeFen.Sql.IDataTypeExtension dataTypeExtension;

/// <summary>
/// The typed connection and its data type extension are captured only when the argument is a
/// HiveConnection; any other connection type leaves both fields null.
/// </summary>
public MetadataDataAccess(EvdeFen.Sql.IDataConnection dataConnection): base(dataConnection, null) {
    if(dataConnection is HiveConnection) {
        connection=(HiveConnection)dataConnection;
        dataTypeExtension=connection.GetDataTypeExtension();
    }
}

/// <summary>
/// Replaces the connection used by later queries; dataTypeExtension keeps the value taken in the
/// constructor, and a non-HiveConnection argument leaves the current connection in place.
/// </summary>
public void SetConnection(EvdeFen.Sql.IDataConnection dataConnection) {
    if(dataConnection is HiveConnection) {
        connection=(HiveConnection)dataConnection;
    }
}

/// <summary>
/// Performs no checks of its own; every query is wrapped in a new QueryEvaluationResult and
/// returned.
/// </summary>
public EvdeFen.Sql.IQueryEvaluationResult CanExecute(EvdeFen.Sql.SQLQuery query) {
    EvdeFen.Sql.IQueryEvaluationResult result=new QueryEvaluationResult(query);
    return result;
}

/// <summary>
/// Returns the typed connection field, which is null when the constructor was not given a
/// HiveConnection.
/// </summary>
public EvdeFen.Sql.IDataConnection GetConnection() {
    EvdeFen.Sql.IDataConnection result=connection;
    return result;
}

/// <summary>
/// Catalog and schema are ignored; only the table name selects the column list. Names are tested in
/// order through ExpressionUtil.qD and the first match wins. Each branch returns a fresh
/// ColumnCollection built from the shared static definitions.
/// </summary>
public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table) {
    ColumnCollection columns;
    if(ExpressionUtil.qD("sys_catalogs", table)) {
        columns=GetCatalogsColumns();
    } else if(ExpressionUtil.qD("sys_schemas", table)) {
        columns=GetSchemasColumns();
    } else if(ExpressionUtil.qD("sys_tables", table)) {
        columns=GetTablesColumns();
    } else if(ExpressionUtil.qD("sys_views", table)) {
        columns=GetViewsColumns();
    } else if(ExpressionUtil.qD("sys_tablesviews", table)) {
        columns=GetTablesViewsColumns();
    } else if(ExpressionUtil.qD("sys_tablecolumns", table)) {
        columns=GetTableColumnsColumns();
    } else if(ExpressionUtil.qD("sys_viewcolumns", table)) {
        columns=GetViewColumnsColumns();
    } else if(ExpressionUtil.qD("sys_procedures", table)) {
        columns=GetProceduresColumns();
    } else if(ExpressionUtil.qD("sys_procedureparameters", table)) {
        columns=GetProcedureParametersColumns();
    } else if(ExpressionUtil.qD("sys_keycolumns", table)) {
        columns=GetKeyColumnsColumns();
    } else if(ExpressionUtil.qD("sys_connection_props", table)||ExpressionUtil.qD("sys_connection_properties", table)) {
        columns=GetConnectionPropsColumns();
    } else if(ExpressionUtil.qD("sys_sqlinfo", table)) {
        columns=GetSqlInfoColumns();
    } else if(ExpressionUtil.qD("sys_querystats", table)) {
        columns=GetQueryStatsColumns();
    } else if(ExpressionUtil.qD("sys_syncstatus", table)) {
        columns=GetSyncStatusColumns();
    } else if(ExpressionUtil.qD("sys_identity", table)) {
        columns=GetIdentityColumns();
    } else if(ExpressionUtil.qD("sys_indexes", table)) {
        columns=GetIndexesColumns();
    } else if(ExpressionUtil.qD("sys_options", table)) {
        columns=GetOptionsColumns();
    } else if(ExpressionUtil.qD("sys_information", table)) {
        columns=GetInformationColumns();
    } else {
        // Any name outside the known sys_ set fails here, so adding a new metadata table needs a
        // branch both here and in the row dispatch in ExecuteQuery.
        throw new LogException("", Localizer.T("The table [{0}] does not exist.", table));
    }
    // The returned array is taken from the new ColumnCollection through s(), not from the static
    // list itself.
    EvdeFen.Sql.ColumnInfo[] result=columns.s();
    return result;
}

/// <summary>
/// Runs in stages: reject non-SELECT statements, bind and visit the query against the table's
/// columns, return an empty set when CacheRules.F says so for maxRows, read filter values from the
/// criteria, evaluate the criteria once, then build the rows for the named table and wrap them in a
/// PagedResultSet.
/// </summary>
public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {
    EvdeFen.Sql.SqlParser parser=query.GetQuery();
    // Only SELECT statements are served; any other statement type throws what ErrorFactory2.C
    // builds with 400 and the localized message.
    if(parser.GetSelect()==null) {
        throw ErrorFactory2.C(400, Localizer.T("Only SELECT queries can be executed on metadata tables."));
    }
    EvdeFen.Sql.SqlQueryStatement select=parser.GetSelect();
    EvdeFen.Sql.SqlTable table=select.GetTable();
    // Holds the table's column collection keyed by the lower-cased table name of the select, for
    // the binder and the visitor below.
    RenameMap<string, ColumnCollection> tableColumns=new RenameMap<string, ColumnCollection>();
    // Binding and visiting happen only when the select names a table; an unknown name makes
    // GetColumns throw here, before any row is built.
    if(table!=null&&!ExpressionUtil.qV(table.GetName())) {
        EvdeFen.Sql.ColumnInfo[] columns=GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
        if(!ExpressionUtil.qV(select.GetTableName())) {
            // The key is lower-cased while the row dispatch further down passes
            // select.GetTableName() unchanged to ExpressionUtil.qD.
            tableColumns.X(select.GetTableName().ToLower(), new ColumnCollection(columns));
        }
        // The binder is given the parsed query and the column map, and the visitor then walks the
        // select with the table's catalog, schema and name plus the same map.
        ColumnBinder binder=new ColumnBinder(connection);
        binder.Y(parser, tableColumns);
        ColumnMetadataVisitor visitor=new ColumnMetadataVisitor(connection, binder, table.GetCatalog(), table.GetSchema(), table.GetName(), tableColumns);
        select.Accept(visitor);
    }
    // When CacheRules.F accepts maxRows, an empty row list is returned before any criteria are
    // read or any metadata is fetched from the connection.
    if(CacheRules.F(maxRows)) {
        return new PagedResultSet(new ColumnList<IPropertyBag>(), select, connection, null);
    }
    string columnName=null;
    string tableName=null;
    string schemaName=null;
    bool pseudoColumnsOnly=false;
    // IsPseudoColumn in the criteria decides, through ExpressionUtil.qn, whether column listings
    // keep only pseudo columns or hide them.
    pseudoColumnsOnly=ExpressionUtil.qn(this.GetCriteriaValue(select, "IsPseudoColumn", parameters));
    string catalogName=this.GetCriteriaValue(select, "CatalogName", parameters);
    // These three reads pass allowPattern true and store the results in the instance fields that
    // ListTableRows, ListViewRows, ListColumnRows and the others read later in this call.
    schemaPattern=this.GetCriteriaValue(select, "SchemaName", parameters, true);
    tablePattern=this.GetCriteriaValue(select, "TableName", parameters, true);
    columnPattern=this.GetCriteriaValue(select, "ColumnName", parameters, true);
    CharBuffer buffer=new CharBuffer();
    // For each of schema, table and column: with no pattern value the plain criteria value is used
    // as the exact name; with a pattern, hj decides whether the name becomes null (matching left
    // to the later F filter) or the text left in buffer.
    if(schemaPattern==null) {
        schemaName=this.GetCriteriaValue(select, "SchemaName", parameters);
    } else {
        // The same buffer instance is passed to all three hj calls in turn.
        schemaName=ExpressionUtil.hj(schemaPattern, buffer)?null:buffer.ToString();
    }
    if(tablePattern==null) {
        tableName=this.GetCriteriaValue(select, "TableName", parameters);
    } else {
        tableName=ExpressionUtil.hj(tablePattern, buffer)?null:buffer.ToString();
    }
    if(columnPattern==null) {
        columnName=this.GetCriteriaValue(select, "ColumnName", parameters);
    } else {
        columnName=ExpressionUtil.hj(columnPattern, buffer)?null:buffer.ToString();
    }
    object criteriaValue=select.GetCriteria()==null?null:select.GetCriteria().Evaluate();
    ColumnList<IPropertyBag> rows=null;
    // Rows are built when there is no criteria, or when its evaluated value is null or not false.
    // When it evaluates to false, rows stay null and an empty result is returned.
    if(select.GetCriteria()==null||criteriaValue==null||!criteriaValue.Equals(false)) {
        // Dispatch uses select.GetTableName(), tested in the same style as GetColumns; a name with
        // no branch leaves rows null, which becomes an empty result below.
        if(ExpressionUtil.qD("sys_catalogs", select.GetTableName())) {
            rows=ListCatalogRows();
        } else if(ExpressionUtil.qD("sys_schemas", select.GetTableName())) {
            rows=ListSchemaRows(catalogName);
        } else if(ExpressionUtil.qD("sys_tables", select.GetTableName())) {
            // tableMappings and viewMappings are the static lists set when GetTablesColumns or
            // GetViewsColumns ran; the row builders accept null and then add no extra columns.
            rows=ListTableRows(catalogName, schemaName, tableName, tableMappings);
        } else if(ExpressionUtil.qD("sys_views", select.GetTableName())) {
            rows=ListViewRows(catalogName, schemaName, tableName, viewMappings);
        } else if(ExpressionUtil.qD("sys_tablesviews", select.GetTableName())) {
            rows=this.ListTableAndViewRows(catalogName, schemaName, tableName);
        } else if(ExpressionUtil.qD("sys_tablecolumns", select.GetTableName())) {
            // Mode 3 restricts the listing to key columns and mode 1 lists all; the value comes
            // from the IsKey criteria through ExpressionUtil.qn.
            string isKeyValue=this.GetCriteriaValue(select, "IsKey", parameters);
            bool keysOnly=ExpressionUtil.qn(isKeyValue);
            // Table columns and view columns share one builder and differ only in which mapping
            // list supplies their extra output values.
            rows=ListColumnRows(catalogName, schemaName, tableName, columnName, keysOnly?3:1, pseudoColumnsOnly, tableColumnMappings);
        } else if(ExpressionUtil.qD("sys_viewcolumns", select.GetTableName())) {
            string isKeyValue=this.GetCriteriaValue(select, "IsKey", parameters);
            bool keysOnly=ExpressionUtil.qn(isKeyValue);
            rows=ListColumnRows(catalogName, schemaName, tableName, columnName, keysOnly?3:1, pseudoColumnsOnly, viewColumnMappings);
        } else if(ExpressionUtil.qD("sys_indexes", select.GetTableName())) {
            rows=ListIndexRows(catalogName, schemaName, tableName);
        } else if(ExpressionUtil.qD("sys_procedures", select.GetTableName())) {
            // Procedure branches reread catalog and schema without pattern handling, while the
            // schemaPattern field set earlier in this call still applies inside the procedure
            // builders.
            catalogName=this.GetCriteriaValue(select, "CatalogName", parameters);
            schemaName=this.GetCriteriaValue(select, "SchemaName", parameters);
            string procedureName=this.GetCriteriaValue(select, "ProcedureName", parameters);
            // The raw ProcedureName value becomes procedurePattern, and hj then decides whether
            // the exact procedure name passed on is null or the buffer text.
            procedurePattern=procedureName;
            procedureName=ExpressionUtil.hj(procedurePattern, buffer)?null:buffer.ToString();
            rows=this.ListProcedureRows(catalogName, schemaName, procedureName);
        } else if(ExpressionUtil.qD("sys_procedureparameters", select.GetTableName())) {
            catalogName=this.GetCriteriaValue(select, "CatalogName", parameters);
            schemaName=this.GetCriteriaValue(select, "SchemaName", parameters);
            string procedureName=this.GetCriteriaValue(select, "ProcedureName", parameters);
            procedurePattern=procedureName;
            procedureName=ExpressionUtil.hj(procedurePattern, buffer)?null:buffer.ToString();
            rows=ListProcedureParameterRows(catalogName, schemaName, procedureName);
        } else if(ExpressionUtil.qD("sys_keycolumns", select.GetTableName())) {
            string isForeignKeyValue=this.GetCriteriaValue(select, "IsForeignKey", parameters);
            bool foreignKeysOnly=ExpressionUtil.qn(isForeignKeyValue);
            // Mode 4 keeps only foreign-key rows and mode 2 keeps key columns plus their
            // references; no mapping list is passed, so sys_keycolumns rows carry no extra
            // columns.
            rows=ListColumnRows(catalogName, schemaName, tableName, columnName, foreignKeysOnly?4:2, pseudoColumnsOnly, null);
        } else if(ExpressionUtil.qD("sys_connection_props", select.GetTableName())||ExpressionUtil.qD("sys_connection_properties", select.GetTableName())) {
            // Starts from the provider's connection property metadata rows and fills in the Value
            // of each property that the connection lists by name.
            dI properties=ProviderInfo.GetConnectionPropertyMetadata();
            ColumnList<string> propertyNames=connection.ListConnectionPropertyNames();
            for(int index=0; index<properties.r(); ++index) {
                IPropertyBag property=properties.l(index);
                string propertyName=ExpressionUtil.qt(property.OH("PropertyName"));
                // Properties named RTK, OAuthClientId or OAuthClientSecret keep their metadata row
                // but never get a Value copied from the connection.
                if(StringUtil2.e(propertyName, "RTK")||StringUtil2.e(propertyName, "OAuthClientId")||StringUtil2.e(propertyName, "OAuthClientSecret")) {
                    continue;
                }
                if(propertyNames.Contains(propertyName)) {
                    properties.l(index).Lm("Value", connection.GetConnectionProperty(propertyName));
                }
            }
            // Second pass: each connection property whose lower-cased name starts with _persist_
            // gets an extra row, unless that name contains rtk, oauthclientid or
            // oauthclientsecret.
            for(int index=0; index<propertyNames.K(); ++index) {
                string name=propertyNames.LN(index).ToLower();
                if(name.StartsWith("_persist_")) {
                    if(name.Contains("rtk")||name.Contains("oauthclientid")||name.Contains("oauthclientsecret")) {
                        continue;
                    }
                    // Ten values are added in this order: name, fixed description, type String,
                    // empty Values and Default, category Session, Required false, the current
                    // value, IsSessionProperty True, and the name again.
                    ColumnList<string> values=new ColumnList<string>();
                    values.Add(name);
                    values.Add("This is a session property, used to save information about this connection.");
                    values.Add("String");
                    values.Add("");
                    values.Add("");
                    values.Add("Session");
                    values.Add("false");
                    // The value is looked up with the lower-cased name, not with the spelling
                    // returned by ListConnectionPropertyNames.
                    values.Add(connection.GetConnectionProperty(name));
                    values.Add("True");
                    values.Add(name);
                    properties.o(values.s(), dI.s);
                }
            }
            // properties.u() runs after both passes, and the rows returned are what properties.M()
            // yields afterwards.
            properties.u();
            rows=properties.M();
        } else if(ExpressionUtil.qD("sys_sqlinfo", select.GetTableName())) {
            // The raw criteria tree is passed so ListSqlInfoRows can filter on a single NAME or
            // VALUE condition itself.
            rows=ListSqlInfoRows(select.GetCriteria(), connection);
        } else if(ExpressionUtil.qD("sys_querystats", select.GetTableName())) {
            // Either id may be null when the criteria does not mention it; both are passed
            // straight to IC.g.
            string id=this.GetCriteriaValue(select, "Id", parameters);
            string connectionId=this.GetCriteriaValue(select, "ConnectionId", parameters);
            rows=ListQueryStatsRows(connectionId, id);
        } else if(ExpressionUtil.qD("sys_syncstatus", select.GetTableName())) {
            // A Query value in the criteria is parsed as a replicate statement; without one,
            // status rows are requested with a null statement.
            string replicateQuery=this.GetCriteriaValue(select, "Query", parameters);
            rows=ListSyncStatusRows(replicateQuery);
        } else if(ExpressionUtil.qD("sys_identity", select.GetTableName())) {
            rows=ListIdentityRows();
        } else if(ExpressionUtil.qD("sys_options", select.GetTableName())) {
            rows=ListOptionRows(select.GetCriteria());
        } else if(ExpressionUtil.qD("sys_information", select.GetTableName())) {
            rows=ListInformationRows();
        }
    }
    // A null row list, as when the criteria evaluated to false or the table had no branch, is
    // replaced by an empty list so callers always receive a result set.
    PagedResultSet resultSet=new PagedResultSet(rows==null?new ColumnList<IPropertyBag>():rows, select, connection, null);
    resultSet.SetTrialRowLimit(-1);
    EvdeFen.Sql.IResultSet result=resultSet;
    return result;
}
/// <summary>
/// Produces one row per catalog name, keyed CatalogName as declared in GetCatalogsColumns; a null
/// array from the connection gives an empty list.
/// </summary>
private ColumnList<IPropertyBag> ListCatalogRows() {
    string[] catalogs=null;
    try {
        // Any failure fetching catalogs is rethrown as a LogException carrying the text from
        // ExpressionUtil.ln and the original exception as inner exception.
        catalogs=connection.GetCatalogs2();
    } catch(Exception ex) {
        throw new LogException("GetSchemas", ExpressionUtil.ln(ex), ex);
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    if(catalogs!=null) {
        foreach(string catalog in catalogs) {
            IPropertyBag row=RowFactory.Y();
            row.Lm("CatalogName", catalog);
            rows.Add(row);
        }
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Produces one row per SchemaInfo with its catalog and schema names; the catalog argument comes
/// from the CatalogName criteria and may be null.
/// </summary>
private ColumnList<IPropertyBag> ListSchemaRows(string catalog) {
    EvdeFen.Sql.SchemaInfo[] schemas=null;
    try {
        schemas=connection.GetSchemas2(catalog);
    } catch(Exception ex) {
        throw new LogException("GetCatalogs", ExpressionUtil.ln(ex), ex);
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    if(schemas!=null) {
        foreach(EvdeFen.Sql.SchemaInfo schema in schemas) {
            IPropertyBag row=RowFactory.Y();
            row.Lm("CatalogName", schema.GetCatalogName());
            row.Lm("SchemaName", schema.GetSchemaName());
            rows.Add(row);
        }
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// The connection lists tables by exact catalog, schema and table name (any of which may be null);
/// pattern filtering is applied afterwards on the returned list before rows are built.
/// </summary>
private ColumnList<IPropertyBag> ListTableRows(string catalog, string schema, string table, ColumnList<ColumnMapping> mappings) {
    TableInfoList tables=connection.ListTables(catalog, schema, table);
    // Runs F only for a non-null pattern that hj accepts, which pairs with the hj test in
    // ExecuteQuery that set the exact name to null for that pattern.
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        tables.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(tablePattern, null)&&tablePattern!=null) {
        tables.F(5, tablePattern, "TableName");
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<tables.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.TableInfo info=tables.q(index);
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("TableName", info.GetTableName());
        row.Lm("TableType", info.GetTableType());
        row.Lm("Description", info.GetRemark());
        // Each mapping adds one output column whose value is the table's extra info under the
        // mapping's source key, in the same order the mapping columns were declared in
        // GetTablesColumns.
        if(mappings!=null) {
            foreach(ColumnMapping mapping in mappings) {
                row.Lm(mapping.OutputName, info.GetExtraInfo(mapping.SourceKey));
            }
        }
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Reports the outcome of the last data-changing statement kept in the connection's session state,
/// one row per affected item; with no session state the result is empty.
/// </summary>
private ColumnList<IPropertyBag> ListIdentityRows() {
    ResultDecorator lastResult=connection.GetSessionState();
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    if(lastResult!=null) {
        // The key column is the first key column of the statement's table, or an empty string when
        // none is found or the lookup fails.
        string keyColumn=GetKeyColumnName(lastResult.u(), connection);
        ColumnList<IPropertyBag> results=lastResult.T();
        string batch=lastResult.i();
        EvdeFen.Sql.SqlParser parser=lastResult.h();
        // Statement types other than INSERT, UPDATE, DELETE and UPSERT, or a missing parser, leave
        // the operation as UNKNOWN.
        string operation="UNKNOWN";
        if(parser!=null) {
            if(parser.GetStatementType()==EvdeFen.Sql.StatementType.INSERT) {
                operation="INSERTED";
            } else if(parser.GetStatementType()==EvdeFen.Sql.StatementType.UPDATE) {
                operation="UPDATED";
            } else if(parser.GetStatementType()==EvdeFen.Sql.StatementType.DELETE) {
                operation="DELETED";
            } else if(parser.GetStatementType()==EvdeFen.Sql.StatementType.UPSERT) {
                operation="UPSERTED";
            }
        }
        // Two sources of per-item results: the in-memory list from the session state when present,
        // otherwise the LastResultInfo result set from the connection's SqlBuilder.
        if(results!=null) {
            foreach(IPropertyBag item in results) {
                IPropertyBag row=RowFactory.Y();
                // When ExpressionUtil.qV holds for keyColumn, the Id comes from the item's own Id
                // entry instead of the key column.
                row.Lm("Id", item.OH(ExpressionUtil.qV(keyColumn)?"Id":keyColumn));
                row.Lm("Batch", batch);
                row.Lm("Operation", operation);
                // Message is set only for items whose Success value is not accepted by
                // ExpressionUtil.qn and whose error message passes the qV test.
                if(!ExpressionUtil.qn(item.OH("Success"))) {
                    string errorMessage=item.OH("ErrorMessage");
                    string errorCode=item.OH("ErrorStatusCode");
                    if(!ExpressionUtil.qV(errorMessage)) {
                        // With error code E1 and message bad row the message is E1:bad row; when
                        // qV holds for the code, only the word FAILED is stored and the message
                        // text is dropped.
                        string message=ExpressionUtil.qV(errorCode)?"FAILED":errorCode+":"+errorMessage;
                        row.Lm("Message", message);
                    }
                }
                rows.Add(row);
            }
        } else {
            // Fallback path when the session state holds no result list; the cached LastResultInfo
            // set is read column by column using indexes resolved once.
            ResultCache cache=connection.GetSqlBuilder();
            EvdeFen.Sql.IResultSet resultInfo;
            ColumnCollection infoColumns;
            try {
                resultInfo=cache.M("LastResultInfo");
                infoColumns=new ColumnCollection(resultInfo.GetMetadata());
            } catch(Exception) {
                return rows;
            }
            try {
                int successIndex=infoColumns.T("Success", null);
                int errorCodeIndex=infoColumns.T("ErrorStatusCode", null);
                int errorMessageIndex=infoColumns.T("ErrorMessage", null);
                // keyIndex stays -1 when there is no key column, and then rows from this path
                // carry no Id at all.
                int keyIndex=ExpressionUtil.qV(keyColumn)?-1:infoColumns.T(keyColumn, null);
                while(resultInfo.Next()) {
                    IPropertyBag row=RowFactory.Y();
                    if(keyIndex>-1) {
                        row.Lm("Id", (string)resultInfo.GetValue(keyIndex, EvdeFen.Sql.SqlValueType.TEXT));
                    }
                    row.Lm("Batch", batch);
                    row.Lm("Operation", operation);
                    // Values are fetched by index with an explicit value type and cast to bool or
                    // string, so the LastResultInfo columns must hold values of those types.
                    if(!(bool)resultInfo.GetValue(successIndex, EvdeFen.Sql.SqlValueType.BOOLEAN)) {
                        string errorMessage=(string)resultInfo.GetValue(errorMessageIndex, EvdeFen.Sql.SqlValueType.TEXT);
                        string errorCode=(string)resultInfo.GetValue(errorCodeIndex, EvdeFen.Sql.SqlValueType.TEXT);
                        if(!ExpressionUtil.qV(errorMessage)) {
                            string message=ExpressionUtil.qV(errorCode)?"FAILED":errorCode+":"+errorMessage;
                            row.Lm("Message", message);
                        }
                    }
                    rows.Add(row);
                }
            } finally {
                // The result set is closed on every exit from the read loop, and an exception from
                // Close is discarded so it cannot replace an earlier one.
                try {
                    resultInfo.Close();
                } catch(Exception) {
                }
            }
        }
    }
    return rows;
}
/// <summary>
/// Lists index entries per table from the connection and applies the same schema and table pattern
/// filters as the table listing.
/// </summary>
private ColumnList<IPropertyBag> ListIndexRows(string catalog, string schema, string table) {
    IndexInfoList indexes=null;
    indexes=connection.ListIndexes(catalog, schema, table);
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        indexes.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(tablePattern, null)&&tablePattern!=null) {
        indexes.F(5, tablePattern, "TableName");
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<indexes.r(); ++index) {
        EvdeFen.Sql.IndexInfo info=indexes.GetIndexAt(index);
        IPropertyBag row=RowFactory.Y();
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("TableName", info.GetTableName());
        row.Lm("IndexName", info.GetIndexName());
        row.Lm("ColumnName", info.GetColumnName());
        // Appending an empty string turns each value into text; for a bool that is True or False.
        row.Lm("IsUnique", info.GetIsUnique()+"");
        row.Lm("IsPrimary", info.GetIsprimary()+"");
        row.Lm("Type", info.GetType()+"");
        row.Lm("SortOrder", info.GetSortOrder());
        row.Lm("Ordinal_Position", info.GetOrdinal()+"");
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Same flow as ListTableRows plus an IsUpdateable value; passing VIEW as the type makes the
/// default false when the view's extra info gives no value.
/// </summary>
private ColumnList<IPropertyBag> ListViewRows(string catalog, string schema, string view, ColumnList<ColumnMapping> mappings) {
    TableInfoList views=connection.ListViews(catalog, schema, view);
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        views.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(tablePattern, null)&&tablePattern!=null) {
        views.F(5, tablePattern, "TableName");
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<views.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.TableInfo info=views.q(index);
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("TableName", info.GetTableName());
        row.Lm("TableType", info.GetTableType());
        row.Lm("Description", info.GetRemark());
        row.Lm("IsUpdateable", IsUpdateable(info, "VIEW"));
        if(mappings!=null) {
            foreach(ColumnMapping mapping in mappings) {
                row.Lm(mapping.OutputName, info.GetExtraInfo(mapping.SourceKey));
            }
        }
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Lists tables and views together, optionally reorders them, skips entries already emitted, and
/// picks the view or table mapping list per entry by its type.
/// </summary>
private ColumnList<IPropertyBag> ListTableAndViewRows(string catalog, string schema, string table) {
    // The final argument false is passed unchanged to ListTablesAndViews.
    TableInfoList tables=connection.ListTablesAndViews(catalog, schema, table, false);
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        tables.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(tablePattern, null)&&tablePattern!=null) {
        tables.F(5, tablePattern, "TableName");
    }
    // When the SortTables option is on (default true), tables.u() is applied to the list before
    // rows are built.
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SortTables, true)) {
        tables.u();
    }
    // Entries already present in seen, as decided by Contains, are skipped; the row object created
    // at the start of such an iteration is discarded.
    ColumnList<EvdeFen.Sql.TableInfo> seen=new ColumnList<EvdeFen.Sql.TableInfo>();
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<tables.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.TableInfo info=tables.q(index);
        if(!seen.Contains(info)) {
            row.Lm("CatalogName", info.GetCatalogName());
            row.Lm("SchemaName", info.GetSchemaName());
            row.Lm("TableName", info.GetTableName());
            row.Lm("TableType", info.GetTableType());
            row.Lm("Description", info.GetRemark());
            // Passing null makes IsUpdateable use the entry's own table type, so views default to
            // false and every other type to true.
            row.Lm("IsUpdateable", IsUpdateable(info, null));
            // Only entries whose type passes qD against VIEW get view mappings; all other types
            // get table mappings, and either list may be null.
            if(ExpressionUtil.qD("VIEW", info.GetTableType())) {
                if(viewMappings!=null) {
                    foreach(ColumnMapping mapping in viewMappings) {
                        row.Lm(mapping.OutputName, info.GetExtraInfo(mapping.SourceKey));
                    }
                }
            } else {
                if(tableMappings!=null) {
                    foreach(ColumnMapping mapping in tableMappings) {
                        row.Lm(mapping.OutputName, info.GetExtraInfo(mapping.SourceKey));
                    }
                }
            }
            rows.Add(row);
            seen.Add(info);
        }
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Builds column or key rows for one table. Mode 1 lists all columns, mode 3 only key columns, mode
/// 2 key columns plus their references, mode 4 only foreign-key reference rows; modes 2 to 4 read
/// from GetForeignKeyColumns, mode 1 from connection.n.
/// </summary>
private ColumnList<IPropertyBag> ListColumnRows(string catalog, string schema, string table, string column, int mode, bool pseudoColumnsOnly, ColumnList<ColumnMapping> mappings) {
    ColumnCollection columns;
    // Modes 2, 3 and 4 all take their columns from GetForeignKeyColumns, and modes 3 and 4 later
    // cast that collection to KeyColumnList.
    if(mode>=2) {
        columns=connection.GetForeignKeyColumns(catalog, schema, table);
    } else {
        ColumnQueryOptions options=new ColumnQueryOptions();
        options.T=true;
        options.y=false;
        options.l=true;
        // The ShowAPICallColumn connection property, default false, turns on one more option flag
        // before the column request.
        if(connection.GetBooleanProperty("ShowAPICallColumn", false)) {
            options.i=true;
        }
        try {
            EvdeFen.Sql.ColumnInfo[] infos=connection.n(catalog, schema, table, options);
            columns=new ColumnCollection(infos);
        } catch(Exception ex) {
            // Errors from the column request are rethrown as what Localizer.r builds from the
            // ExceptionText.e message, keeping the original as inner exception.
            throw Localizer.r("", ExceptionText.e(ex), ex);
        }
    }
    // Pattern filters run on the whole collection before the loop, on schema, table and column
    // name in that order.
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        columns.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(tablePattern, null)&&tablePattern!=null) {
        columns.F(5, tablePattern, "TableName");
    }
    if(ExpressionUtil.hj(columnPattern, null)&&columnPattern!=null) {
        columns.F(5, columnPattern, "ColumnName");
    }
    string pseudoColumnsSetting=connection.GetConnectionProperty("PseudoColumns");
    // Pseudo columns the connection's PseudoColumns setting accepts for this table are kept in
    // normal listings; others are hidden unless pseudoColumnsOnly is requested.
    ColumnList<oP> pseudoColumns=ColumnInfoFactory.F(pseudoColumnsSetting, table);
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<columns.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.ColumnInfo info=columns.q(index);
        // A column counts as a pseudo column when its IsPseudoColumn extra info passes
        // ExpressionUtil.qn.
        bool isPseudoColumn=ExpressionUtil.qn(info.GetExtraInfo("IsPseudoColumn"));
        if(pseudoColumnsOnly) {
            if(!isPseudoColumn) {
                continue;
            }
        } else {
            if(isPseudoColumn&&!ColumnInfoFactory.e(pseudoColumns, info.GetColumnName())) {
                continue;
            }
        }
        // Mode 3 keeps only entries the KeyColumnList accepts through ql, and mode 4 only those it
        // accepts through tZ; modes 1 and 2 skip this test.
        if(mode==3) {
            if(!((KeyColumnList)columns).ql(index)) {
                continue;
            }
        } else if(mode==4) {
            if(!((KeyColumnList)columns).tZ(index)) {
                continue;
            }
        }
        // An exact column name from the criteria is matched against columns.u(index), after any
        // column pattern filter has run.
        if(column!=null) {
            if(!ExpressionUtil.qD(column, columns.u(index))) {
                continue;
            }
        }
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("TableName", info.GetTableName());
        row.Lm("ColumnName", info.GetColumnName());
        // DataType is written as its integer text, and the name comes from the data type extension
        // first, then from QA.o when that yields nothing.
        int dataType=info.GetDataType();
        row.Lm("DataType", string.Concat(dataType));
        string dataTypeName=null;
        if(dataTypeExtension!=null) {
            dataTypeName=dataTypeExtension.GetDataTypeName(info);
        }
        if(ExpressionUtil.qV(dataTypeName)) {
            dataTypeName=QA.o(dataType);
        }
        row.Lm("DataTypeName", dataTypeName);
        // A size of -1 means no Length entry is written; the same rule applies to scale and
        // precision below, so a column with size -1 has no Length value at all.
        if(info.GetColumnSize()>-1) {
            row.Lm("Length", string.Concat(info.GetColumnSize()));
        }
        if(info.GetScale()>-1) {
            row.Lm("NumericScale", string.Concat(info.GetScale()));
        }
        row.Lm("IsNullable", string.Concat(info.GetIsNullable()));
        row.Lm("Description", info.GetDescription());
        row.Lm("Ordinal", string.Concat(info.GetOrdinal()));
        row.Lm("IsAutoIncrement", string.Concat(info.GetIsAutoIncrement()));
        row.Lm("IsGeneratedColumn", string.Concat(info.GetIsDbGenerated()));
        row.Lm("IsReadOnly", string.Concat(info.GetIsReadonly()));
        row.Lm("IsKey", string.Concat(info.GetIsKey()));
        // IsArray and IsPseudoColumn are always written as lower-case true or false text, while
        // the other flags use string.Concat of their values.
        bool isArray=ExpressionUtil.qn(info.GetExtraInfo("IsArray"));
        row.Lm("IsArray", isArray?"true":"false");
        row.Lm("IsPseudoColumn", isPseudoColumn?"true":"false");
        if(info.GetPrecision()>-1) {
            row.Lm("NumericPrecision", string.Concat(info.GetPrecision()));
        }
        // Mapping values are written before IsHidden and before the mode 3 overrides, so a mapping
        // whose output name is IsKey or IsForeignKey is overwritten in mode 3.
        if(mappings!=null) {
            foreach(ColumnMapping mapping in mappings) {
                row.Lm(mapping.OutputName, info.GetExtraInfo(mapping.SourceKey));
            }
        }
        row.Lm("IsHidden", string.Concat(info.GetIsHidden()));
        // In mode 3 every kept row is marked as a key and not a foreign key, whatever IsKey the
        // column reported above.
        if(mode==3) {
            row.Lm("IsKey", "true");
            row.Lm("IsForeignKey", "false");
        }
        // Modes 2 and 4 never add the base row through the else branch below; mode 2 adds it only
        // for key columns, and both modes add one extra row per parsed reference.
        if(mode==4||mode==2) {
            if(mode==2) {
                if(info.GetIsKey()) {
                    row.Lm("IsForeignKey", "false");
                    rows.Add(row);
                }
            }
            // The reference is wrapped in parentheses so that a comma-separated list of references
            // parses as one expression list; for example Customers.Id, Orders.Id becomes
            // (Customers.Id, Orders.Id).
            string reference=info.GetReference();
            if(!ExpressionUtil.qV(reference)) {
                reference="("+reference+")";
                EvdeFen.Sql.SqlExpression referenceExpression;
                try {
                    EvdeFen.Sql.SqlTokenizer tokenizer=new EvdeFen.Sql.SqlTokenizer(reference);
                    EvdeFen.Sql.SqlStatement statement=new EvdeFen.Sql.SqlSelectStatement(null);
                    referenceExpression=SqlTokenHelper.u(tokenizer, statement);
                } catch(Exception ex) {
                    // A reference that cannot be parsed fails the whole listing with a
                    // LogException, not just this column.
                    throw new LogException("ParseReference", Localizer.T("Reference value is invalid."), ex);
                }
                EvdeFen.Sql.SqlExpressionList expressionList=null;
                // A single parsed expression is wrapped in a one-element list so both shapes go
                // through the same loop.
                if(referenceExpression is EvdeFen.Sql.SqlExpressionList) {
                    expressionList=(EvdeFen.Sql.SqlExpressionList)referenceExpression;
                } else {
                    expressionList=new EvdeFen.Sql.SqlExpressionList(new EvdeFen.Sql.SqlExpression[] {referenceExpression});
                }
                EvdeFen.Sql.SqlExpression[] expressions=expressionList.GetExprList();
                for(int expressionIndex=0; expressionIndex<expressions.Length; ++expressionIndex) {
                    EvdeFen.Sql.SqlExpression expression=expressions[expressionIndex];
                    // keyRow is obtained from RowFactory.X with the finished base row as its
                    // argument, and then receives its foreign-key fields.
                    IPropertyBag keyRow=RowFactory.X(row);
                    string foreignKeyName="";
                    string referencedCatalog="";
                    string referencedSchema="";
                    string referencedTable="";
                    string referencedColumn="";
                    // A criteria element supplies the key name from its left column and the
                    // referenced table and column from its right column; a right column without a
                    // table fails with a LogException.
                    if(expression is EvdeFen.Sql.SqlCriteria) {
                        EvdeFen.Sql.SqlExpression left=((EvdeFen.Sql.SqlCriteria)expression).GetLeft();
                        if(left is EvdeFen.Sql.SqlGeneralColumn) {
                            foreignKeyName=((EvdeFen.Sql.SqlGeneralColumn)left).GetColumnName();
                        }
                        EvdeFen.Sql.SqlExpression right=((EvdeFen.Sql.SqlCriteria)expression).GetRight();
                        if(right is EvdeFen.Sql.SqlGeneralColumn) {
                            EvdeFen.Sql.SqlGeneralColumn rightColumn=(EvdeFen.Sql.SqlGeneralColumn)right;
                            EvdeFen.Sql.SqlTable referencedSqlTable=rightColumn.GetTable();
                            if(referencedSqlTable==null) {
                                throw new LogException("ParseReference", Localizer.T("Reference value is invalid."));
                            }
                            referencedCatalog=referencedSqlTable.GetCatalog();
                            referencedSchema=referencedSqlTable.GetSchema();
                            referencedTable=rightColumn.GetTableName();
                            referencedColumn=rightColumn.GetColumnName();
                        }
                    } else if(expression is EvdeFen.Sql.SqlGeneralColumn) {
                        EvdeFen.Sql.SqlTable referencedSqlTable=((EvdeFen.Sql.SqlGeneralColumn)expression).GetTable();
                        if(referencedSqlTable==null) {
                            throw new LogException("ParseReference", Localizer.T("Reference value is invalid."));
                        }
                        referencedCatalog=referencedSqlTable.GetCatalog();
                        referencedSchema=referencedSqlTable.GetSchema();
                        referencedTable=((EvdeFen.Sql.SqlGeneralColumn)expression).GetTableName();
                        referencedColumn=((EvdeFen.Sql.SqlGeneralColumn)expression).GetColumnName();
                    }
                    // With no explicit key name, one is built from both sides, for example
                    // FK_Orders_CustomerId_REF_Customers_Id when multiple catalogs and schemas are
                    // off.
                    if(ExpressionUtil.qV(foreignKeyName)) {
                        foreignKeyName=BuildForeignKeyName(info, referencedCatalog, referencedSchema, referencedTable, referencedColumn);
                    }
                    keyRow.Lm("IsKey", "false");
                    keyRow.Lm("IsForeignKey", "true");
                    keyRow.Lm("PrimaryKeyName", BuildPrimaryKeyName(referencedCatalog, referencedSchema, referencedTable, referencedColumn));
                    keyRow.Lm("ForeignKeyName", foreignKeyName);
                    // Referenced catalog and schema fall back to the connection's own names only
                    // when the parsed table returns null; an element of another shape leaves them
                    // as empty strings, which are kept.
                    keyRow.Lm("ReferencedCatalogName", referencedCatalog!=null?referencedCatalog:connection.GetCatalogName());
                    keyRow.Lm("ReferencedSchemaName", referencedSchema!=null?referencedSchema:connection.GetSchemaName());
                    keyRow.Lm("ReferencedTableName", referencedTable);
                    keyRow.Lm("ReferencedColumnName", referencedColumn);
                    rows.Add(keyRow);
                }
            }
        } else {
            // Modes 1 and 3 add the base row here once per kept column.
            rows.Add(row);
        }
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Lists procedures by exact catalog, schema and name, then applies the schemaPattern and
/// procedurePattern filters; false is passed unchanged to GetProceduresInternal.
/// </summary>
private ColumnList<IPropertyBag> ListProcedureRows(string catalog, string schema, string procedure) {
    ProcedureInfoList procedures=connection.GetProceduresInternal(catalog, schema, procedure, false);
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        procedures.F(5, schemaPattern, "SchemaName");
    }
    // procedurePattern was assigned in ExecuteQuery just before this call, so its value belongs to
    // the current query.
    if(ExpressionUtil.hj(procedurePattern, null)&&procedurePattern!=null) {
        procedures.F(5, procedurePattern, "ProcedureName");
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<procedures.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.SpInfo info=procedures.q(index);
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("ProcedureName", info.GetProcedureName());
        row.Lm("Description", info.GetDescription());
        row.Lm("ProcedureType", info.GetProcedureType());
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Lists procedure parameters with the same exact-name and pattern rules as procedures; parameter
/// names are emitted under ColumnName, so the ColumnName pattern from the criteria filters
/// parameters.
/// </summary>
private ColumnList<IPropertyBag> ListProcedureParameterRows(string catalog, string schema, string procedure) {
    ProcedureParameterInfoList parameters=connection.ListProcedureParameters(catalog, schema, procedure);
    if(ExpressionUtil.hj(schemaPattern, null)&&schemaPattern!=null) {
        parameters.F(5, schemaPattern, "SchemaName");
    }
    if(ExpressionUtil.hj(procedurePattern, null)&&procedurePattern!=null) {
        parameters.F(5, procedurePattern, "ProcedureName");
    }
    // columnPattern was read from the ColumnName criteria at the start of ExecuteQuery and is
    // reused here for parameter names.
    if(ExpressionUtil.hj(columnPattern, null)&&columnPattern!=null) {
        parameters.F(5, columnPattern, "ColumnName");
    }
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    for(int index=0; index<parameters.r(); ++index) {
        IPropertyBag row=RowFactory.Y();
        EvdeFen.Sql.SpParameterInfo info=parameters.q(index);
        row.Lm("CatalogName", info.GetCatalogName());
        row.Lm("SchemaName", info.GetSchemaName());
        row.Lm("ProcedureName", info.GetProcedureName());
        row.Lm("ColumnName", info.GetParameterName());
        // Direction, DataType and the size fields are written as text through string.Concat, with
        // no -1 check unlike ListColumnRows, so unknown values appear as their raw numbers.
        row.Lm("Direction", string.Concat(info.GetParamType()));
        row.Lm("DataType", string.Concat(info.GetDataType()));
        row.Lm("DataTypeName", info.GetDataTypeName());
        row.Lm("NumericPrecision", string.Concat(info.GetPrecision()));
        row.Lm("Length", string.Concat(info.GetColumnSize()));
        row.Lm("NumbericScale", string.Concat(info.GetScale()));
        row.Lm("IsNullable", string.Concat(info.GetIsNullable()));
        row.Lm("IsRequired", string.Concat(info.GetIsRequired()));
        bool isArray=ExpressionUtil.qn(info.GetExtraInfo("IsArray"));
        row.Lm("IsArray", isArray?"true":"false");
        row.Lm("Description", info.GetDescription());
        row.Lm("Ordinal", string.Concat(info.GetOrdinal()));
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// One row per item that IC.g yields for the given connection id and query id, in the order they
/// are enumerated.
/// </summary>
private ColumnList<IPropertyBag> ListQueryStatsRows(string connectionId, string id) {
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    foreach(IN stats in IC.g(connectionId, id)) {
        rows.Add(CreateQueryStatsRow(stats));
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Builds one row per replicate status entry while status.a() returns true, for all entries or for
/// the one replicate statement given in the Query criteria.
/// </summary>
private ColumnList<IPropertyBag> ListSyncStatusRows(string query) {
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    EvdeFen.Sql.SqlReplicateStatement replicate=null;
    // A Query value for which qV holds leaves the statement null rather than being parsed.
    if(!ExpressionUtil.qV(query)) {
        replicate=EvdeFen.Sql.SqlParser.Parse(query).GetReplicate();
    }
    // The status object is created from the connection and its parsed settings, then given the
    // statement through e() before the read loop starts.
    Im status=Im.i(connection, connection.GetParsedConnectionSettings());
    status.e(replicate);
    while(status.a()) {
        IPropertyBag row=RowFactory.Y();
        row.Lm("ReplicateId", status.d());
        row.Lm("Query", status.q());
        row.Lm("Source", status.X());
        row.Lm("Destination", status.M());
        row.Lm("Other", status.W());
        // Timestamps are formatted with a T separator and a zone suffix; a null time leaves the
        // column out of the row.
        if(status.i()!=null) {
            row.Lm("LastModTime", status.i().u("yyyy-MM-dd'T'HH:mm:ssZ"));
        }
        if(status.T()!=null) {
            row.Lm("LastRunTime", status.T().u("yyyy-MM-dd'T'HH:mm:ssZ"));
        }
        row.Lm("AffectedRows", string.Concat(status.s()));
        // Info and Status are written only when non-null, so rows can differ in which keys they
        // carry.
        if(status.V()!=null) {
            row.Lm("Info", status.V());
        }
        if(status.J()!=null) {
            row.Lm("Status", status.J());
        }
        rows.Add(row);
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Builds one row from a stats entry; IsRunning is written as lower-case true or false text.
/// </summary>
private static IPropertyBag CreateQueryStatsRow(IN stats) {
    IPropertyBag row=RowFactory.Y();
    row.Lm("Id", stats.G);
    row.Lm("ConnectionId", stats.k);
    row.Lm("Sql", stats.h);
    row.Lm("IsRunning", stats.s?"true":"false");
    // StartTime uses a pattern with a space between date and time and no zone, and stays null when
    // stats.v is null.
    row.Lm("StartTime", stats.v==null?null:stats.v.u("yyyy-MM-dd HH:mm:ss"));
    row.Lm("AffectedRows", string.Concat(stats.d));
    IPropertyBag result=row;
    return result;
}
/// <summary>
/// Builds the one-column definition once under the static lock; later calls only wrap the cached
/// list.
/// </summary>
private ColumnCollection GetCatalogsColumns() {
    lock (syncRoot) {
        if(catalogsColumns==null) {
            catalogsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            catalogsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_catalogs", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    // The collection is created after the lock is released, from what the cached list's d method
    // returns for the ColumnInfo type.
    ColumnCollection result=new ColumnCollection(catalogsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
private ColumnCollection GetSchemasColumns() {
    lock (syncRoot) {
        if(schemasColumns==null) {
            schemasColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            schemasColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_schemas", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            schemasColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_schemas", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(schemasColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Declares six fixed columns with ordinals 0 to 5, then one text column per combined table or view
/// mapping starting at ordinal 6.
/// </summary>
private ColumnCollection GetTablesViewsColumns() {
    lock (syncRoot) {
        if(tablesViewsColumns==null) {
            tablesViewsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            // GetCombinedMappings also ensures tableMappings and viewMappings are parsed, so this
            // call fills three static mapping fields while the lock is held.
            tableViewMappings=GetCombinedMappings();
            if(tableViewMappings!=null) {
                foreach(ColumnMapping mapping in tableViewMappings) {
                    tablesViewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tablesviews", mapping.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
        }
    }
    ColumnCollection result=new ColumnCollection(tablesViewsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Five fixed columns take ordinals 0 to 4, so the first table mapping column gets ordinal 5.
/// </summary>
private ColumnCollection GetTablesColumns() {
    lock (syncRoot) {
        if(tablesColumns==null) {
            tablesColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", "Description", "512", ordinal++, "string", false, true, "true", "", "", "", false, null, false));
            // Parses CustomizedSysTables on first use; ListTableRows then reads the same
            // tableMappings list when filling values.
            EnsureTableMappings();
            if(tableMappings!=null) {
                foreach(ColumnMapping mapping in tableMappings) {
                    tablesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_tables", mapping.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
        }
    }
    ColumnCollection result=new ColumnCollection(tablesColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Six fixed columns take ordinals 0 to 5, and view mapping columns follow from ordinal 6.
/// </summary>
private ColumnCollection GetViewsColumns() {
    lock (syncRoot) {
        if(viewsColumns==null) {
            viewsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "TableType", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", "IsUpdateable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            // Parses CustomizedSysViews on first use; ListViewRows reads the same viewMappings
            // list for the values.
            EnsureViewMappings();
            if(viewMappings!=null) {
                foreach(ColumnMapping mapping in viewMappings) {
                    viewsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_views", mapping.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
                }
            }
        }
    }
    ColumnCollection result=new ColumnCollection(viewsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Ten fixed columns matching the ten keys that ListInformationRows fills from ProviderInfo.
/// </summary>
private ColumnCollection GetInformationColumns() {
    lock (syncRoot) {
        if(informationColumns==null) {
            informationColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "Product", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "Version", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "Datasource", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "NodeId", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "HelpURL", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "License", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "Location", "3", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "Environment", "3", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "DataSyncVersion", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            informationColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_information", "DataSyncCategory", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(informationColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Column definitions for sys_tablecolumns come from AddColumnListColumns together with the table
/// column mappings, parsed inside the lock.
/// </summary>
private ColumnCollection GetTableColumnsColumns() {
    lock (syncRoot) {
        if(tableColumnsColumns==null) {
            tableColumnsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            // The mapping list must be parsed before AddColumnListColumns so that its mapping
            // columns are appended.
            EnsureTableColumnMappings();
            AddColumnListColumns(tableColumnsColumns, "EvdeFen", "ApacheHive", "sys_tablecolumns", tableColumnMappings);
        }
    }
    ColumnCollection result=new ColumnCollection(tableColumnsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Same layout as sys_tablecolumns but named sys_viewcolumns and extended with the view column
/// mappings.
/// </summary>
private ColumnCollection GetViewColumnsColumns() {
    lock (syncRoot) {
        if(viewColumnsColumns==null) {
            viewColumnsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            EnsureViewColumnMappings();
            AddColumnListColumns(viewColumnsColumns, "EvdeFen", "ApacheHive", "sys_viewcolumns", viewColumnMappings);
        }
    }
    ColumnCollection result=new ColumnCollection(viewColumnsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Shared layout for table and view column listings: nineteen fixed columns with ordinals 0 to 18,
/// then one text column per mapping starting at 19.
/// </summary>
private static void AddColumnListColumns(ColumnList<EvdeFen.Sql.ColumnInfo> target, string catalog, string schema, string table, ColumnList<ColumnMapping> mappings) {
    int ordinal=0;
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "NumericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "Description", "1024", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsAutoIncrement", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsGeneratedColumn", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsReadOnly", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsHidden", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    target.Add(ColumnInfoFactory.G(catalog, schema, table, "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
    // IsPseudoColumn is the one column here built through ColumnInfoFactory.Y with an extra-info
    // map setting IsPseudoColumn to true, the key ListColumnRows reads through GetExtraInfo.
    OrderedMap extraInfo=new OrderedMap();
    extraInfo.q("IsPseudoColumn", "true");
    target.Add(ColumnInfoFactory.Y(catalog, schema, table, "IsPseudoColumn", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false, false, null, extraInfo));
    // A null mapping list adds no extra columns; an empty parsed list behaves the same.
    if(mappings!=null) {
        foreach(ColumnMapping mapping in mappings) {
            target.Add(ColumnInfoFactory.G(catalog, schema, table, mapping.OutputName, "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
}
/// <summary>
/// Four text columns matching the keys written by ListIdentityRows.
/// </summary>
private ColumnCollection GetIdentityColumns() {
    lock (syncRoot) {
        if(identityColumns==null) {
            identityColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            identityColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_identity", "Id", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            identityColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_identity", "Batch", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            identityColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_identity", "Operation", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            identityColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_identity", "Message", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(identityColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Ten columns in the order ListIndexRows writes its keys.
/// </summary>
private ColumnCollection GetIndexesColumns() {
    lock (syncRoot) {
        if(indexesColumns==null) {
            indexesColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "IndexName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "ColumnName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "IsUnique", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "IsPrimary", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "Type", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "SortOrder", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            indexesColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_indexes", "Ordinal_Position", "12", ordinal++, "short", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(indexesColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Five columns matching the keys written by ListProcedureRows.
/// </summary>
private ColumnCollection GetProceduresColumns() {
    lock (syncRoot) {
        if(proceduresColumns==null) {
            proceduresColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            proceduresColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedures", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            proceduresColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedures", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            proceduresColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedures", "ProcedureName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            proceduresColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedures", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            proceduresColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedures", "ProcedureType", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(proceduresColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Fifteen columns; the NumbericScale spelling matches the key that ListProcedureParameterRows
/// writes.
/// </summary>
private ColumnCollection GetProcedureParametersColumns() {
    lock (syncRoot) {
        if(procedureParametersColumns==null) {
            procedureParametersColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "ProcedureName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "Direction", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "DataType", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "DataTypeName", "32", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "NumericPrecision", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "Length", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "NumbericScale", "5", ordinal++, "int", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "IsNullable", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "IsRequired", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "IsArray", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "Description", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            procedureParametersColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_procedureparameters", "Ordinal", "12", ordinal++, "int", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(procedureParametersColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Twelve columns covering both plain key rows and the foreign-key reference rows built in
/// ListColumnRows modes 2 and 4.
/// </summary>
private ColumnCollection GetKeyColumnsColumns() {
    lock (syncRoot) {
        if(keyColumnsColumns==null) {
            keyColumnsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "CatalogName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "SchemaName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "TableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "IsKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "IsForeignKey", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "PrimaryKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ForeignKeyName", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ReferencedCatalogName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ReferencedSchemaName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ReferencedTableName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            keyColumnsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_keycolumns", "ReferencedColumnName", "512", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(keyColumnsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Nine columns for connection properties; the same definitions serve both accepted table names.
/// </summary>
private ColumnCollection GetConnectionPropsColumns() {
    lock (syncRoot) {
        if(connectionPropsColumns==null) {
            connectionPropsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "ShortDescription", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Type", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Values", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Default", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Category", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Required", "3", ordinal++, "boolean", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "Value", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            connectionPropsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_connection_props", "IsSessionProperty", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(connectionPropsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Two columns, NAME and VALUE, matching CreateSqlInfoRow and the names FilterRows can be asked to
/// test.
/// </summary>
private ColumnCollection GetSqlInfoColumns() {
    lock (syncRoot) {
        if(sqlInfoColumns==null) {
            sqlInfoColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            sqlInfoColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_sqlinfo", "NAME", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            sqlInfoColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_sqlinfo", "VALUE", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(sqlInfoColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Five columns; Id is the only one with true in the argument position that all other columns here
/// set to false.
/// </summary>
private ColumnCollection GetQueryStatsColumns() {
    lock (syncRoot) {
        if(queryStatsColumns==null) {
            queryStatsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            queryStatsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_querystats", "Id", "255", ordinal++, "string", true, true, null, "", "", "", false, null, false));
            queryStatsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_querystats", "Sql", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            queryStatsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_querystats", "StartTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
            queryStatsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_querystats", "IsRunning", "3", ordinal++, "boolean", false, false, null, "", "", "", false, null, false));
            queryStatsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_querystats", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(queryStatsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Ten columns; Other is the only one with true in the argument position that the rest set to
/// false.
/// </summary>
private ColumnCollection GetSyncStatusColumns() {
    lock (syncRoot) {
        if(syncStatusColumns==null) {
            syncStatusColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "ReplicateId", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Source", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Destination", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Query", "4000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "LastModTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "LastRunTime", "255", ordinal++, "timestamp", false, true, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Status", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Info", "255", ordinal++, "string", false, false, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "AffectedRows", "255", ordinal++, "long", false, false, null, "", "", "", false, null, false));
            syncStatusColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_syncstatus", "Other", "4000", ordinal++, "string", true, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(syncStatusColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Two columns, Name and Value, matching CreateOptionRow.
/// </summary>
private ColumnCollection GetOptionsColumns() {
    lock (syncRoot) {
        if(optionsColumns==null) {
            optionsColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
            int ordinal=0;
            optionsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_options", "Name", "255", ordinal++, "string", false, true, null, "", "", "", false, null, false));
            optionsColumns.Add(ColumnInfoFactory.G("EvdeFen", "ApacheHive", "sys_options", "Value", "2000", ordinal++, "string", false, true, null, "", "", "", false, null, false));
        }
    }
    ColumnCollection result=new ColumnCollection(optionsColumns.d(typeof(EvdeFen.Sql.ColumnInfo)));
    return result;
}
/// <summary>
/// Returns the name of the first column that reports itself as a key, or an empty string when the
/// table is null, has no key column, or the column lookup throws.
/// </summary>
public static string GetKeyColumnName(EvdeFen.Sql.SqlTable table, EvdeFen.Sql.IDataConnection dataConnection) {
    string keyColumn="";
    try {
        if(table!=null) {
            EvdeFen.Sql.ColumnInfo[] columns=dataConnection.GetColumns(table.GetCatalog(), table.GetSchema(), table.GetName());
            foreach(EvdeFen.Sql.ColumnInfo column in columns) {
                if(column.GetIsKey()) {
                    keyColumn=column.GetColumnName();
                    break;
                }
            }
        }
    } catch(Exception) {
    }
    string result=keyColumn;
    return result;
}
/// <summary>
/// Parses option entries of the form OutputName = SourceKey into mappings; a null option value
/// gives an empty list, so callers never receive null from here.
/// </summary>
private static ColumnList<ColumnMapping> ParseColumnMappings(EvdeFen.Sql.DbOptions option) {
    string[] entries=SqlDialectRegistry.OptionBuilder.GetConfigAsStringArray(option);
    if(entries==null) {
        return new ColumnList<ColumnMapping>();
    }
    ColumnList<ColumnMapping> mappings=new ColumnList<ColumnMapping>();
    foreach(string entry in entries) {
        // Each entry is tokenized on its own, so one malformed entry stops parsing of all entries.
        EvdeFen.Sql.SqlTokenizer tokenizer=new EvdeFen.Sql.SqlTokenizer(entry);
        try {
            string outputName=tokenizer.NextToken().Value;
            tokenizer.EnsureNextToken("=");
            string sourceKey=tokenizer.NextToken().Value;
            // Any token after the source key makes the entry invalid; for example Owner =
            // ownerName parses, while Owner = ownerName extra throws.
            if(!tokenizer.EOF()) {
                throw new LogException("ParseReference", Localizer.T("CustomizedSysTableOrViewColumns value is invalid."));
            }
            // Entries where qV holds for either name are skipped rather than rejected.
            if(!ExpressionUtil.qV(outputName)&&!ExpressionUtil.qV(sourceKey)) {
                mappings.Add(new ColumnMapping(outputName, sourceKey));
            }
        } catch(Exception ex) {
            // Both the invalid-entry exception and tokenizer errors end up wrapped in a new
            // LogException carrying the text from ExpressionUtil.ln.
            throw new LogException("", ExpressionUtil.ln(ex), ex);
        }
    }
    return mappings;
}
/// <summary>
/// Keeps rows whose cell in the named column is non-null and matches the value; rows without that
/// column are always dropped.
/// </summary>
private static ColumnList<IPropertyBag> FilterRows(string columnName, string op, string value, ColumnList<IPropertyBag> rows) {
    ColumnList<IPropertyBag> matches=new ColumnList<IPropertyBag>();
    foreach(IPropertyBag row in rows) {
        string cell=row.OH(columnName);
        if(cell!=null) {
            bool isMatch=false;
            // LIKE values go through ExpressionUtil.qg and GlobMatcher.V; an = compares the cell
            // and value through StringUtil2.e.
            if(StringUtil2.e(op, "LIKE")) {
                isMatch=GlobMatcher.V(cell, ExpressionUtil.qg(value));
            } else if(op.Equals("=")) {
                isMatch=StringUtil2.e(cell, value);
            }
            if(isMatch) {
                matches.Add(row);
            }
        }
    }
    ColumnList<IPropertyBag> result=matches;
    return result;
}
/// <summary>
/// Builds every SQL info row, then narrows them by one simple condition when the criteria is a
/// single SqlCriteria with a column on the left, an operator and a right side.
/// </summary>
private ColumnList<IPropertyBag> ListSqlInfoRows(EvdeFen.Sql.SqlConditionNode criteria, HiveConnection hiveConnection) {
    ColumnList<IPropertyBag> rows=BuildSqlInfoRows(hiveConnection);
    if(criteria is EvdeFen.Sql.SqlCriteria) {
        EvdeFen.Sql.SqlCriteria condition=(EvdeFen.Sql.SqlCriteria)criteria;
        // Criteria of any other shape returns all rows unfiltered; the row set is still returned
        // only when ExecuteQuery's evaluated criteria was not false.
        if(condition.GetLeft() is EvdeFen.Sql.SqlGeneralColumn&&condition.GetOperatorAsString()!=null&&condition.GetRight()!=null) {
            try {
                // The right side is evaluated and turned into text, so a parameter or literal
                // works as long as Evaluate succeeds; failures are rethrown as a LogException.
                ColumnList<IPropertyBag> filtered=FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString(null), rows);
                return filtered;
            } catch(Exception ex) {
                throw new LogException("", ExceptionText.e(ex), ex);
            }
        }
    }
    return rows;
}
/// <summary>
/// Same single-condition filtering as ListSqlInfoRows, applied to the option rows.
/// </summary>
private static ColumnList<IPropertyBag> ListOptionRows(EvdeFen.Sql.SqlConditionNode criteria) {
    ColumnList<IPropertyBag> rows=BuildOptionRows();
    if(criteria is EvdeFen.Sql.SqlCriteria) {
        EvdeFen.Sql.SqlCriteria condition=(EvdeFen.Sql.SqlCriteria)criteria;
        if(condition.GetLeft() is EvdeFen.Sql.SqlGeneralColumn&&condition.GetOperatorAsString()!=null&&condition.GetRight()!=null) {
            try {
                ColumnList<IPropertyBag> filtered=FilterRows(condition.GetResolvedLeftName(), condition.GetOperatorAsString(), condition.GetRight().Evaluate().GetValueAsString(null), rows);
                return filtered;
            } catch(Exception ex) {
                throw new LogException("", ExceptionText.e(ex), ex);
            }
        }
    }
    return rows;
}
/// <summary>
/// Always produces exactly one row, with each value taken from ProviderInfo under the same key as
/// its column name.
/// </summary>
private ColumnList<IPropertyBag> ListInformationRows() {
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    IPropertyBag row=RowFactory.Y();
    row.Lm("Product", ProviderInfo.GetInfoValue("Product"));
    row.Lm("Version", ProviderInfo.GetInfoValue("Version"));
    row.Lm("Datasource", ProviderInfo.GetInfoValue("Datasource"));
    row.Lm("NodeId", ProviderInfo.GetInfoValue("NodeId"));
    row.Lm("HelpURL", ProviderInfo.GetInfoValue("HelpURL"));
    row.Lm("License", ProviderInfo.GetInfoValue("License"));
    row.Lm("Location", ProviderInfo.GetInfoValue("Location"));
    row.Lm("Environment", ProviderInfo.GetInfoValue("Environment"));
    row.Lm("DataSyncVersion", ProviderInfo.GetInfoValue("DataSyncVersion"));
    row.Lm("DataSyncCategory", ProviderInfo.GetInfoValue("DataSyncCategory"));
    rows.Add(row);
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Rows are built in a fixed order, one per capability name, from connection reserved properties,
/// dialect options and provider info.
/// </summary>
private ColumnList<IPropertyBag> BuildSqlInfoRows(HiveConnection hiveConnection) {
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    string aggregates="";
    // HasCapability asks the connection whether the named property is reserved; without aggs the
    // aggregate list is an empty string, not NO.
    if(HasCapability("aggs")) {
        aggregates="AVG, COUNT, MAX, MIN, SUM, DISTINCT";
    }
    rows.Add(CreateSqlInfoRow("AGGREGATE_FUNCTIONS", aggregates));
    rows.Add(CreateSqlInfoRow("COUNT", HasCapability("count")?"YES":"NO"));
    // Quote characters default to square brackets when the options give none.
    rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_OPEN_CHAR", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierOpenQuote, "[")));
    rows.Add(CreateSqlInfoRow("IDENTIFIER_QUOTE_CLOSE_CHAR", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierCloseQuote, "]")));
    CharBuffer operators=new CharBuffer();
    // Operators are joined with a comma and a space; a null operator array gives an empty string.
    if(GetSupportedOperators()!=null) {
        foreach(string op in GetSupportedOperators()) {
            if(operators.b()>0) {
                operators.cw(", ");
            }
            operators.cw(op);
        }
    }
    rows.Add(CreateSqlInfoRow("SUPPORTED_OPERATORS", operators.ToString()));
    string groupBy="NO";
    // Example: groupby and groupbycollate reserved but not groupbynorelation gives EQUALS_SELECT,
    // SQL_GB_COLLATE; without groupby the value is NO.
    if(HasCapability("groupby")) {
        groupBy="";
        if(HasCapability("groupbynorelation")) {
            groupBy="NO_RELATION";
        } else {
            groupBy="EQUALS_SELECT";
        }
        if(HasCapability("groupbycollate")) {
            groupBy+=", SQL_GB_COLLATE";
        }
    }
    rows.Add(CreateSqlInfoRow("GROUP_BY", groupBy));
    string joins="";
    // joins is checked before joinsfull, so when both are reserved the shorter join list is
    // reported.
    if(HasCapability("joins")) {
        joins="LEFT, RIGHT, FULL, INNER";
    } else if(HasCapability("joinsfull")) {
        joins="NESTED, LEFT, RIGHT, INNER, NOT_ORDERED, ALL_COMPARISON_OPS";
    }
    // OJ_CAPABILITIES holds the join list and OUTER_JOINS only YES or NO, both keyed on the same
    // two capabilities.
    rows.Add(CreateSqlInfoRow("OJ_CAPABILITIES", HasCapability("joins")||HasCapability("joinsfull")?joins:"NO"));
    rows.Add(CreateSqlInfoRow("OUTER_JOINS", HasCapability("joins")||HasCapability("joinsfull")?"YES":"NO"));
    string subqueries="";
    // As with joins, subqueries wins over subqueriesfull when both are reserved.
    if(HasCapability("subqueries")) {
        subqueries="COMPARISON, EXISTS, IN";
    } else if(HasCapability("subqueriesfull")) {
        subqueries="COMPARISON, EXISTS, IN, CORRELATED_SUBQUERIES, QUANTIFIED";
    }
    rows.Add(CreateSqlInfoRow("SUBQUERIES", HasCapability("subqueries")||HasCapability("subqueriesfull")?subqueries:"NO"));
    rows.Add(CreateSqlInfoRow("STRING_FUNCTIONS", GetStringFunctions()));
    rows.Add(CreateSqlInfoRow("NUMERIC_FUNCTIONS", GetNumericFunctions()));
    rows.Add(CreateSqlInfoRow("TIMEDATE_FUNCTIONS", GetTimeDateFunctions()));
    rows.Add(CreateSqlInfoRow("REPLICATION_SKIP_TABLES", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.ReplicationSkipTables)));
    rows.Add(CreateSqlInfoRow("REPLICATION_TIMECHECK_COLUMNS", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.ReplicationTimeCheckColumns)));
    rows.Add(CreateSqlInfoRow("IDENTIFIER_PATTERN", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.IdentifierPattern)));
    rows.Add(CreateSqlInfoRow("DDL_CAPABILITIES", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.DDLCapabilities, "")));
    rows.Add(CreateSqlInfoRow("DML_CAPABILITIES", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.DMLCapabilities)));
    rows.Add(CreateSqlInfoRow("SUPPORT_TRANSACTION", SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportTransaction, false)?"YES":"NO"));
    object dialect=SqlDialectRegistry.OptionBuilder.GetConfigAsObject(EvdeFen.Sql.DbOptions.Dialect);
    // DIALECT is added only when the option is set and is not a Dialect object; the remaining
    // value is cast to string.
    if(!(dialect==null||dialect is EvdeFen.Sql.Dialect)) {
        rows.Add(CreateSqlInfoRow("DIALECT", (string)dialect));
    }
    rows.Add(CreateSqlInfoRow("KEY_PROPERTIES", SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.KeyProperties)));
    rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_SCHEMAS", SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)?"YES":"NO"));
    rows.Add(CreateSqlInfoRow("SUPPORTS_MULTIPLE_CATALOGS", SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)?"YES":"NO"));
    rows.Add(CreateSqlInfoRow("DataSyncVersion".ToUpper(), ProviderInfo.GetInfoValue("DataSyncVersion")));
    rows.Add(CreateSqlInfoRow("DataSyncCategory".ToUpper(), ProviderInfo.GetInfoValue("DataSyncCategory")));
    // Reported as lower-case true or false, unlike the YES/NO rows around it.
    rows.Add(CreateSqlInfoRow("SUPPORTSENHANCEDSQL", SupportsEnhancedSql(hiveConnection)?"true":"false"));
    // Batch support is YES when any of bulkinsert, bulkupdate or bulkdelete is reserved.
    rows.Add(CreateSqlInfoRow("SUPPORTS_BATCH_OPERATIONS", connection.IsReservedProperty("bulkinsert")||connection.IsReservedProperty("bulkupdate")||connection.IsReservedProperty("bulkdelete")?"YES":"NO"));
    rows.Add(CreateSqlInfoRow("SQL_CAP", GetSqlCapabilities()));
    rows.Add(CreateSqlInfoRow("PREFERRED_CACHE_OPTIONS", (string)connection.GetDbOption(EvdeFen.Sql.DbOptions.PreferredCacheOptions)));
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Lists every DbOptions value that has a configured value of type string, bool, int or string
/// array; other types and null values produce no row.
/// </summary>
private static ColumnList<IPropertyBag> BuildOptionRows() {
    ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
    System.Array options=System.Enum.GetValues(typeof(EvdeFen.Sql.DbOptions));
    if(options!=null) {
        for(int index=0; index<options.Length; ++index) {
            EvdeFen.Sql.DbOptions option=(EvdeFen.Sql.DbOptions)options.GetValue(index);
            object value=SqlDialectRegistry.OptionBuilder.GetConfigAsObject(option);
            if(value!=null) {
                // Scalars use ToString, so a bool appears as True or False and an int as its
                // decimal text.
                if(value is string||value is bool||value is int) {
                    rows.Add(CreateOptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), value.ToString()));
                } else if(value is string[]) {
                    CharBuffer buffer=new CharBuffer();
                    string[] items=(string[])value;
                    for(int itemIndex=0; itemIndex<items.Length; ++itemIndex) {
                        if(itemIndex!=0) {
                            buffer.cw(",");
                        }
                        buffer.cw(items[itemIndex]);
                    }
                    rows.Add(CreateOptionRow(System.Enum.GetName(typeof(EvdeFen.Sql.DbOptions), option), buffer.ToString()));
                }
            }
        }
    }
    ColumnList<IPropertyBag> result=rows;
    return result;
}
/// <summary>
/// Walks the data access chain from GetDataAccess through GetNext until it reaches null, and
/// reports true when any link is a ConnectionWrapper.
/// </summary>
private static bool SupportsEnhancedSql(HiveConnection hiveConnection) {
    bool found=false;
    EvdeFen.Sql.IDataAccess access=hiveConnection.GetDataAccess();
    while(access!=null) {
        if(access is ConnectionWrapper) {
            found=true;
        }
        try {
            // An exception from GetNext is discarded and access keeps its current value.
            access=access.GetNext();
        } catch(Exception) {
        }
    }
    bool result=found;
    return result;
}
/// <summary>
/// A configured list is rebuilt with each piece from ExpressionUtil.qp trimmed and upper-cased;
/// pieces concat and upper  become CONCAT,UPPER. With no configured value the fixed default list is
/// returned.
/// </summary>
private static string GetStringFunctions() {
    string configured=SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.StringFunctions);
    if(!ExpressionUtil.qV(configured)) {
        CharBuffer buffer=new CharBuffer();
        string[] functions=ExpressionUtil.qp(configured, ',');
        foreach(string function in functions) {
            string trimmed=function.Trim();
            if(buffer.b()>0) {
                buffer.cw(",");
            }
            buffer.cw(trimmed.ToUpper());
        }
        return buffer.ToString();
    }
    return "ASCII,CHAR,CONCAT,LEFT,LTRIM,REPLACE,RIGHT,RTRIM,SOUNDEX,SPACE,SUBSTRING";
}
/// <summary>
/// Same rebuild as GetStringFunctions for the NumericFunctions option, with its own default list.
/// </summary>
private static string GetNumericFunctions() {
    string configured=SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.NumericFunctions);
    if(!ExpressionUtil.qV(configured)) {
        CharBuffer buffer=new CharBuffer();
        string[] functions=ExpressionUtil.qp(configured, ',');
        foreach(string function in functions) {
            string trimmed=function.Trim();
            if(buffer.b()>0) {
                buffer.cw(",");
            }
            buffer.cw(trimmed.ToUpper());
        }
        return buffer.ToString();
    }
    return "ABS,ACOS,ASIN,ATAN,CEILING,COS,COT,DEGREES,EXP,FLOOR,LOG,LOG10,PI,POWER,RADIANS,RAND,ROUND,SIGN,SIN,SQRT,TAN";
}
/// <summary>
/// Same rebuild for TimeDateFunctions, defaulting to four date and time functions.
/// </summary>
private static string GetTimeDateFunctions() {
    string configured=SqlDialectRegistry.OptionBuilder.GetConfigAsString(EvdeFen.Sql.DbOptions.TimeDateFunctions);
    if(!ExpressionUtil.qV(configured)) {
        CharBuffer buffer=new CharBuffer();
        string[] functions=ExpressionUtil.qp(configured, ',');
        foreach(string function in functions) {
            string trimmed=function.Trim();
            if(buffer.b()>0) {
                buffer.cw(",");
            }
            buffer.cw(trimmed.ToUpper());
        }
        return buffer.ToString();
    }
    return "CURRENT_DATE,CURRENT_TIMESTAMP,MONTH,YEAR";
}
/// <summary>
/// One SQL info row with upper-case NAME and VALUE keys, matching GetSqlInfoColumns.
/// </summary>
private static IPropertyBag CreateSqlInfoRow(string name, string value) {
    IPropertyBag row=RowFactory.Y();
    row.Lm("NAME", name);
    row.Lm("VALUE", value);
    IPropertyBag result=row;
    return result;
}
/// <summary>
/// One option row with Name and Value keys, matching GetOptionsColumns.
/// </summary>
private static IPropertyBag CreateOptionRow(string name, string value) {
    IPropertyBag row=RowFactory.Y();
    row.Lm("Name", name);
    row.Lm("Value", value);
    IPropertyBag result=row;
    return result;
}
/// <summary>
/// Capabilities are read from the connection's reserved properties, so HasCapability needs a
/// non-null connection.
/// </summary>
private bool HasCapability(string capability) {
    bool result=connection.IsReservedProperty(capability);
    return result;
}
/// <summary>
/// Passes through the provider's feature string unchanged for the SQL_CAP row.
/// </summary>
private static string GetSqlCapabilities() {
    string result=ProviderInfo.GetSupportedFeatures();
    return result;
}
/// <summary>
/// The table's own IsUpdateable extra info wins; otherwise views default to false and all other
/// types to true. Example: a TABLE with no extra info gives true, a VIEW gives false.
/// </summary>
private static string IsUpdateable(EvdeFen.Sql.TableInfo info, string tableType) {
    bool defaultValue;
    // When qV holds for the passed type, the table's own type is used instead, which is how
    // ListTableAndViewRows handles mixed lists.
    if(ExpressionUtil.qV(tableType)) {
        tableType=info.GetTableType();
    }
    if(ExpressionUtil.qD("VIEW", tableType)) {
        defaultValue=false;
    } else {
        defaultValue=true;
    }
    string result=ExpressionUtil.qn(info.GetExtraInfo("IsUpdateable"), defaultValue)?"true":"false";
    return result;
}
/// <summary>
/// Operator list from the provider; may be null, which BuildSqlInfoRows tolerates.
/// </summary>
private static string[] GetSupportedOperators() {
    string[] result=ProviderInfo.GetOperators();
    return result;
}
/// <summary>
/// Builds FK_ plus the owning column's parts, _REF, and the referenced parts; catalog and schema
/// parts appear only when the matching SupportsMultiple option is on and the part passes qV.
/// Example with schemas on: FK_s_Orders_CustId_REF_s_Customers_Id.
/// </summary>
private static string BuildForeignKeyName(EvdeFen.Sql.ColumnInfo column, string referencedCatalog, string referencedSchema, string referencedTable, string referencedColumn) {
    CharBuffer buffer=new CharBuffer();
    buffer.cw("FK");
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)&&!ExpressionUtil.qV(column.GetCatalogName())) {
        buffer.cw("_").cw(column.GetCatalogName());
    }
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)&&!ExpressionUtil.qV(column.GetSchemaName())) {
        buffer.cw("_").cw(column.GetSchemaName());
    }
    // Table and column parts are always appended, even when empty, so an empty name still leaves
    // its underscore.
    buffer.cw("_").cw(column.GetTableName());
    buffer.cw("_").cw(column.GetColumnName());
    buffer.cw("_REF");
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)&&!ExpressionUtil.qV(referencedCatalog)) {
        buffer.cw("_").cw(referencedCatalog);
    }
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)&&!ExpressionUtil.qV(referencedSchema)) {
        buffer.cw("_").cw(referencedSchema);
    }
    buffer.cw("_").cw(referencedTable);
    buffer.cw("_").cw(referencedColumn);
    string result=buffer.ToString();
    return result;
}
/// <summary>
/// Builds PK_ followed by the referenced parts under the same catalog and schema rules, for example
/// PK_Customers_Id when both options are off.
/// </summary>
private static string BuildPrimaryKeyName(string catalog, string schema, string table, string column) {
    CharBuffer buffer=new CharBuffer();
    buffer.cw("PK");
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)&&!ExpressionUtil.qV(catalog)) {
        buffer.cw("_").cw(catalog);
    }
    if(SqlDialectRegistry.OptionBuilder.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)&&!ExpressionUtil.qV(schema)) {
        buffer.cw("_").cw(schema);
    }
    buffer.cw("_").cw(table);
    buffer.cw("_").cw(column);
    string result=buffer.ToString();
    return result;
}
/// <summary>
/// Starts with all table mappings, then adds each view mapping whose output name is not already
/// present. Example: table Owner=a with view Owner=b and Size=c gives Owner=a and Size=c.
/// </summary>
private static ColumnList<ColumnMapping> GetCombinedMappings() {
    EnsureTableMappings();
    EnsureViewMappings();
    ColumnList<ColumnMapping> combined=new ColumnList<ColumnMapping>();
    foreach(ColumnMapping mapping in tableMappings) {
        combined.Add(mapping);
    }
    foreach(ColumnMapping mapping in viewMappings) {
        bool exists=false;
        foreach(ColumnMapping existing in combined) {
            if(existing.MatchesName(mapping)) {
                exists=true;
                break;
            }
        }
        if(!exists) {
            combined.Add(mapping);
        }
    }
    return combined;
}
/// <summary>
/// Lazily parses CustomizedSysTables once; not locked itself, and it runs inside the syncRoot lock
/// when reached from a Get...Columns method.
/// </summary>
private static void EnsureTableMappings() {
    if(tableMappings==null) {
        tableMappings=ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysTables);
    }
}
/// <summary>
/// Lazy parse of CustomizedSysViews under the same rules as EnsureTableMappings.
/// </summary>
private static void EnsureViewMappings() {
    if(viewMappings==null) {
        viewMappings=ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysViews);
    }
}
/// <summary>
/// Lazy parse of CustomizedSysTableColumns, used for the sys_tablecolumns definitions and row
/// values.
/// </summary>
private static void EnsureTableColumnMappings() {
    if(tableColumnMappings==null) {
        tableColumnMappings=ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysTableColumns);
    }
}
/// <summary>
/// Lazy parse of CustomizedSysViewColumns, used for the sys_viewcolumns definitions and row values.
/// </summary>
private static void EnsureViewColumnMappings() {
    if(viewColumnMappings==null) {
        viewColumnMappings=ParseColumnMappings(EvdeFen.Sql.DbOptions.CustomizedSysViewColumns);
    }
}
/// <summary>
/// Reads a criteria value without pattern handling.
/// </summary>
private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement select, string name, EvdeFen.Sql.QueryParameterCollection parameters) {
    string result=this.GetCriteriaValue(select, name, parameters, false);
    return result;
}
/// <summary>
/// Resolves the name against the select list first, so a filter written on an alias or on the real
/// column name can both be found.
/// </summary>
private string GetCriteriaValue(EvdeFen.Sql.SqlQueryStatement select, string name, EvdeFen.Sql.QueryParameterCollection parameters, bool allowPattern) {
    string columnName=name;
    string alias=name;
    // The first select column whose alias or column name passes StringUtil2.e against name
    // supplies both names; with no match both stay as name and only one lookup is made.
    foreach(EvdeFen.Sql.SqlColumn column in select.GetColumns()) {
        if(StringUtil2.e(name, column.GetAlias())||StringUtil2.e(name, column.GetColumnName())) {
            columnName=column.GetColumnName();
            alias=column.GetAlias();
            break;
        }
    }
    string value=EvaluateCriteria(select, columnName, parameters, allowPattern);
    string result;
    // A second lookup under the alias happens only when the first gave null and the names differ.
    // Example: select TableName AS tn with WHERE tn = 'x' finds nothing under TableName, then
    // finds x under tn.
    if(value==null&&!StringUtil2.e(columnName, alias)) {
        result=EvaluateCriteria(select, alias, parameters, allowPattern);
    } else {
        result=value;
    }
    return result;
}
/// <summary>
/// Looks up the criteria expression for one column through MetadataReader.V; with no expression the
/// result is null.
/// </summary>
private string EvaluateCriteria(EvdeFen.Sql.SqlQueryStatement select, string name, EvdeFen.Sql.QueryParameterCollection parameters, bool allowPattern) {
    EvdeFen.Sql.SqlExpression expression=MetadataReader.V(select.GetCriteria(), name, allowPattern);
    if(expression!=null) {
        // A parameter placeholder is resolved from the parameter collection by name, and a missing
        // parameter fails the query with what ErrorFactory2.C builds from 400.
        if(SqlTokenHelper.V(expression)) {
            EvdeFen.Sql.QueryParameter parameter=MetadataReader.u(parameters, ((EvdeFen.Sql.SqlValueExpression)expression).GetParameterName());
            if(parameter==null) {
                throw ErrorFactory2.C(400, Localizer.T("Parameter {0} was not found in the parameter collection.", new object[]{((EvdeFen.Sql.SqlValueExpression)expression).GetParameterName()}));
            }
            return parameter.GetValueAsString();
        }
        // A literal that evaluates to the NULL value type yields null, the same result as having
        // no filter at all.
        EvdeFen.Sql.SqlValue value=expression.Evaluate();
        if(value.GetValueType()==EvdeFen.Sql.SqlValueType.NULL) {
            return null;
        }
        return value.GetValueAsString(null);
    }
    return null;
}
/// <summary>
/// One parsed option entry: the output column name shown to callers and the extra-info key read
/// from each table, view or column info.
/// </summary>
private sealed class ColumnMapping {
    public string OutputName;
    public string SourceKey;
    public ColumnMapping(string outputName, string sourceKey) {
        OutputName=outputName;
        SourceKey=sourceKey;
    }
    /// <summary>
    /// Two mappings count as the same when ExpressionUtil.qD accepts their output names; source
    /// keys are not compared.
    /// </summary>
    public bool MatchesName(ColumnMapping other) {
        if(ExpressionUtil.qD(OutputName, other.OutputName)) {
            return true;
        }
        return false;
    }
}
}
}
