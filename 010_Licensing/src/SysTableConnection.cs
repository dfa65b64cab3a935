/*
 * Provides a data-access layer that carries out transaction control, metadata discovery,
 * connection lifecycle and query execution by running named .rsd scripts. It looks for each script
 * under the connection's script location or asks the schema resolver for it. When a method's
 * script is absent, most methods hand the call to the next data-access object in the chain, while
 * others merge results from both or throw. Most script calls go through RunQueryPipeline with an
 * OrderedMap of inputs, and the rows that come back are read as property bags keyed by names such
 * as BaseCatalogName or TableName. CREATE, DROP and ALTER TABLE are routed to sys_tables.rsd after
 * optional capability and existence checks. The generatingSchemaFiles flag is shared by GetColumns
 * and Connect so that schema-file generation does not re-enter itself.
 */
using System;
using EvdeFen.Sql;
namespace Licensing {
  /// <summary>
  /// Sits in a chain of data-access objects: the base constructor receives the connection and the
  /// next object, which the methods here reach through the inherited connection and nextAccess
  /// members.
  /// </summary>
  internal class SysTableConnection : QueryDataAccessBase {
    /// <summary>
    /// Isolation level codes accepted by SetIsolationLevel; IsolationUnspecified is also what
    /// GetIsolationLevel reports when there is no next object in the chain.
    /// </summary>
    private const int IsolationUnspecified=-1;
    private const int IsolationReadUncommitted=256;
    private const int IsolationReadCommitted=4096;
    private const int IsolationRepeatableRead=65536;
    private const int IsolationSerializable=1048576;
    /// <summary>
    /// Filled once by EnsureColumnMetadataKeys with the 18 row keys that BuildColumnInfos reads
    /// directly, so GetOtherProperties can leave them out of a column's extra properties; being
    /// static, it is shared by every instance.
    /// </summary>
    private static string[] columnMetadataKeys;
    /// <summary>
    /// Set while GetColumns or Connect is generating schema files, so that a nested GetColumns or
    /// Connect on this instance skips its generation step instead of starting another round.
    /// </summary>
    private bool generatingSchemaFiles = false;
    public SysTableConnection(EvdeFen.Sql.IDataConnection connection,EvdeFen.Sql.IDataAccess next) : base(connection,next){
    }
    /// <summary>
    /// Runs sys_transaction.rsd with Verb GETAUTOCOMMIT and parses the first row's autocommit
    /// value, using true when it cannot be read. If the script is absent the next object answers
    /// instead. With no next object, or when the script returns no rows, the result is true.
    /// </summary>
    public override bool GetAutoCommit() {
        string script="sys_transaction.rsd";
        bool result;
        // The double negation reads as "the script file exists or the schema resolver has it", so
        // a script known only to the resolver, with no file on disk, still takes this branch;
        // every script check in this class uses the same test.
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          OrderedMap parameters=new OrderedMap();
          parameters.Put("Verb","GETAUTOCOMMIT");
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          ColumnList<IPropertyBag> rows=RunQueryPipeline(null,null,0,path,parameters,0,CallKind.GETSYSTEMINFO);
          // A null or empty row list falls through to the default of true below rather than asking
          // the next object.
          if (!(rows==null)&&rows.GetCount()>0) {
            result=ExpressionUtil.ToBoolean(rows.Get(0).GetValue("autocommit"),true);
            return result;
          }
        }else if (!(nextAccess==null)) {
          result=nextAccess.GetAutoCommit();
          return result;
        }
        result=true;
        return result;
    }
    /// <summary>
    /// The flag is sent as the string true or false and the script's result is ignored. Without the
    /// script the next object is told instead; with neither, the call does nothing.
    /// </summary>
    public override void SetAutoCommit(bool autoCommit) {
        string script="sys_transaction.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          OrderedMap parameters=new OrderedMap();
          parameters.Put("Verb","SETAUTOCOMMIT");
          parameters.Put("AutoCommit",((autoCommit) ? ("true") : ("false")));
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,path,parameters,0,CallKind.GETSYSTEMINFO);
        }else if (!(nextAccess==null)) {
          nextAccess.SetAutoCommit(autoCommit);
        }
    }
    /// <summary>
    /// Begin, commit and rollback share one pattern: sys_transaction.rsd runs with only a Verb
    /// input, and when the script is absent the call goes down the chain or, with no next object,
    /// is silently dropped.
    /// </summary>
    public override void BeginTransaction() {
        string script="sys_transaction.rsd";
        {
        OrderedMap parameters;
        string result;
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          parameters=new OrderedMap();
          parameters.Put("Verb","BEGIN");
          // Despite its name, result here holds the script path, not a query result.
          result=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,result,parameters,0,CallKind.GETSYSTEMINFO);
        }else if (!(nextAccess==null)) {
          nextAccess.BeginTransaction();
        }
        }
    }
    /// <summary>
    /// Same pattern as BeginTransaction with Verb COMMIT.
    /// </summary>
    public override void CommitTransaction() {
        string script="sys_transaction.rsd";
        {
        OrderedMap parameters;
        string result;
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          parameters=new OrderedMap();
          parameters.Put("Verb","COMMIT");
          result=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,result,parameters,0,CallKind.GETSYSTEMINFO);
        }else if (!(nextAccess==null)) {
          nextAccess.CommitTransaction();
        }
        }
    }
    /// <summary>
    /// Same pattern as BeginTransaction with Verb ROLLBACK.
    /// </summary>
    public override void RollbackTransaction() {
        string script="sys_transaction.rsd";
        {
        OrderedMap parameters;
        string result;
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          parameters=new OrderedMap();
          parameters.Put("Verb","ROLLBACK");
          result=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,result,parameters,0,CallKind.GETSYSTEMINFO);
        }else if (!(nextAccess==null)) {
          nextAccess.RollbackTransaction();
        }
        }
    }
    /// <summary>
    /// Never runs the script: the level comes only from the next object, and without one the method
    /// reports IsolationUnspecified (-1).
    /// </summary>
    public override int GetIsolationLevel() {
        int result;
        if (!(nextAccess==null)) {
          result=nextAccess.GetIsolationLevel();
        }else {
          result=IsolationUnspecified;
        }
        return result;
    }
    /// <summary>
    /// Translates the level code into the text the script receives as IsolationLevel. An unknown
    /// code throws a ConnectionException before the script runs, but only when the script exists;
    /// without the script the raw code goes to the next object unchecked.
    /// </summary>
    public override void SetIsolationLevel(int level) {
        string script="sys_transaction.rsd";
        {
        OrderedMap parameters;
        string result;
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          parameters=new OrderedMap();
          parameters.Put("Verb","SETISOLATIONLEVEL");
          switch(level){
          case IsolationReadUncommitted:
          parameters.Put("IsolationLevel","READ UNCOMMITTED");
          break;
          case IsolationReadCommitted:
          parameters.Put("IsolationLevel","READ COMMITTED");
          break;
          // An unspecified level falls through to this case, so -1 is sent as REPEATABLE READ, the
          // same as IsolationRepeatableRead.
          case IsolationUnspecified:
          case IsolationRepeatableRead:
          parameters.Put("IsolationLevel","REPEATABLE READ");
          break;
          case IsolationSerializable:
          parameters.Put("IsolationLevel","SERIALIZABLE");
          break;
          default:
          throw new LogException("ConnectionException",Localizer.Translate("Feature is not supported."));
          }
          result=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,result,parameters,0,CallKind.GETSYSTEMINFO);
        }else if (!(nextAccess==null)) {
          nextAccess.SetIsolationLevel(level);
        }
        }
    }
    /// <summary>
    /// Does nothing and is not forwarded to the next object.
    /// </summary>
    public override void Reset() {
    }
    /// <summary>
    /// Merges two sources: catalogs from the next object come first, then one BaseCatalogName per
    /// row of sys_catalogs.rsd. Duplicates are not removed, so a catalog reported by both appears
    /// twice. If the script is absent the method throws an Invalid object name error, even when the
    /// next object has already returned catalogs.
    /// </summary>
    public override string[] GetCatalogs() {
        ColumnList<string> catalogs=new ColumnList<string>();
        {
        string[] result;
        if (!(nextAccess==null)) {
          string[] nextCatalogs=nextAccess.GetCatalogs();
          if (!(nextCatalogs==null)) {
            foreach (string catalog in nextCatalogs) {
              catalogs.Add(catalog);
            }
          }
        }
        string script="sys_catalogs.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          ColumnList<IPropertyBag> rows=RunQueryPipeline(null,null,0,path,null,0,CallKind.GETCATALOGS);
          if (!(rows==null)) {
            foreach (IPropertyBag row in rows) {
              catalogs.Add(row.GetValue("BaseCatalogName"));
            }
          }
        }else {
          throw Localizer.CreateException("ConnectionException","Invalid object name '{0}'.",script);
        }
        result=catalogs.ToTypedArray(typeof(string));
        return result;
        }
    }
    /// <summary>
    /// Same merge-then-throw pattern as GetCatalogs, using sys_schemas.rsd. The catalog is sent as
    /// CatalogName only when it is non-null, and each row becomes a SchemaInfo that carries all of
    /// its non-null values as a property map built by ToMap.
    /// </summary>
    public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
        ColumnList<EvdeFen.Sql.SchemaInfo> schemas=new ColumnList<EvdeFen.Sql.SchemaInfo>();
        {
        EvdeFen.Sql.SchemaInfo[] result;
        if (!(nextAccess==null)) {
          EvdeFen.Sql.SchemaInfo[] nextSchemas=nextAccess.GetSchemas(catalog);
          if (!(nextSchemas==null)) {
            foreach (EvdeFen.Sql.SchemaInfo schema in nextSchemas) {
              schemas.Add(schema);
            }
          }
        }
        string script="sys_schemas.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          OrderedMap inputs=new OrderedMap();
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          ColumnList<IPropertyBag> rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSCHEMAS);
          if (!(rows==null)) {
            foreach (IPropertyBag row in rows) {
              OrderedMap properties=ToMap(row);
              schemas.Add(new EvdeFen.Sql.SchemaInfo(row.GetValue("BaseCatalogName"),row.GetValue("BaseSchemaName"),properties));
            }
          }
        }else {
          throw Localizer.CreateException("ConnectionException","Invalid object name '{0}'.",script);
        }
        result=schemas.ToTypedArray(typeof(EvdeFen.Sql.SchemaInfo));
        return result;
        }
    }
    /// <summary>
    /// GetTableInfos returns null only when sys_tables.rsd is absent; an empty array from a present
    /// script is returned as is and does not fall back to the next object.
    /// </summary>
    public override EvdeFen.Sql.TableInfo[] GetTables(string catalog,string schema,string table) {
        EvdeFen.Sql.TableInfo[] tables=GetTableInfos(catalog,schema,table,TableKind.Table);
        EvdeFen.Sql.TableInfo[] result;
        if (!(tables==null)) {
          result=tables;
        }else if (!(nextAccess==null)) {
          result=nextAccess.GetTables(catalog,schema,table);
        }else {
          result=new EvdeFen.Sql.TableInfo[0];
        }
        return result;
    }
    /// <summary>
    /// Same choice as GetTables, but reading sys_views.rsd and typing entries as VIEW.
    /// </summary>
    public override EvdeFen.Sql.TableInfo[] GetViews(string catalog,string schema,string table) {
        EvdeFen.Sql.TableInfo[] views=GetTableInfos(catalog,schema,table,TableKind.View);
        EvdeFen.Sql.TableInfo[] result;
        if (!(views==null)) {
          result=views;
        }else if (!(nextAccess==null)) {
          result=nextAccess.GetViews(catalog,schema,table);
        }else {
          result=new EvdeFen.Sql.TableInfo[0];
        }
        return result;
    }
    /// <summary>
    /// Columns come from sys_tablecolumns.rsd, or from the next object when that script is absent.
    /// Afterwards, when the GenerateSchemaFiles property is OnUse (case-insensitive) and
    /// _ignore_generateschemafiles is not true, schema files are generated for the requested table,
    /// or for each table in the column list when table is null. The result is never null: a missing
    /// list becomes an empty array.
    /// </summary>
    public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog,string schema,string table) {
        EvdeFen.Sql.ColumnInfo[] columns=GetColumnsFromScript(catalog,schema,table);
        if (!(!(null==columns))) {
          if (!(nextAccess==null)) {
            columns=nextAccess.GetColumns(catalog,schema,table);
          }
        }
        // The flag keeps generation from starting again if it leads back into GetColumns; the
        // finally block clears it even when something inside throws.
        if (!(generatingSchemaFiles)) {
          try {
            generatingSchemaFiles=true;
            string mode=connection.GetConnectionProperty("GenerateSchemaFiles");
            bool ignore=connection.GetBooleanProperty("_ignore_generateschemafiles",false);
            if ((ExpressionUtil.EqualsIgnoreCase("OnUse",mode)&&!(ignore))) {
              if ((table==null)) {
                string lastCatalog=null;
                string lastSchema=null;
                string lastTable=null;
                // Columns are taken as grouped by table, and a file is generated each time the
                // catalog, schema or table changes from the previous column. Columns ordered A.x,
                // A.y, B.z give two calls, one for A and one for B; if A appeared again after B,
                // it would get a third call.
                foreach (EvdeFen.Sql.ColumnInfo column in (columns ?? new EvdeFen.Sql.ColumnInfo[0])) {
                  if ((!(ExpressionUtil.AreEqual(lastTable,column.GetTableName()))||!(ExpressionUtil.AreEqual(lastSchema,column.GetSchemaName()))||!(ExpressionUtil.AreEqual(lastCatalog,column.GetCatalogName())))) {
                    this.GenerateSchemaFile(column.GetCatalogName(),column.GetSchemaName(),column.GetTableName());
                    lastCatalog=column.GetCatalogName();
                    lastSchema=column.GetSchemaName();
                    lastTable=column.GetTableName();
                  }
                }
              }else {
                this.GenerateSchemaFile(catalog,schema,table);
              }
            }
          }finally {
            generatingSchemaFiles=false;
          }
        }
        if ((columns==null)) {
          return new EvdeFen.Sql.ColumnInfo[0];
        }else {
          return columns;
        }
    }
    /// <summary>
    /// Reads index columns from sys_indexes.rsd, sending catalog, schema and table filters only
    /// when they are non-null. Without the script the method throws UnsupportedException and does
    /// not consult the next object. Each row becomes one IndexInfo, so an index over several
    /// columns gives one entry per column.
    /// </summary>
    public override EvdeFen.Sql.IndexInfo[] GetIndexes(string catalog,string schema,string table) {
        ColumnList<EvdeFen.Sql.IndexInfo> indexes=new ColumnList<EvdeFen.Sql.IndexInfo>();
        string script="sys_indexes.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          ColumnList<IPropertyBag> rows=null;
          OrderedMap inputs=new OrderedMap();
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          if (!(schema==null)) {
            inputs.Put("SchemaName",schema);
          }
          if (!(table==null)) {
            inputs.Put("TableName",table);
          }
          try {
            rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSYSTEMINFO);
          } catch (LogException ex) {
            object caseSensitive=connection.GetDbOption(EvdeFen.Sql.DbOptions.CaseSensitive);
            if ((caseSensitive!=null&&Convert.ToBoolean(caseSensitive)&&ExpressionUtil.AreEqual("404",ex.GetSource()))) {
              throw Localizer.WrapException(ex.GetSource(),ex.GetBaseMessage()+"\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.",ex,ProviderInfo.DataSourceName);
            }else {
              throw ex;
            }
          }
          // Catalog and schema start from the connection's own names and are replaced from the row
          // only when the configuration supports multiple schemas or catalogs; a row's schema is
          // used only when multiple schemas are supported.
          bool multipleSchemas=SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas);
          bool multipleCatalogs=SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs);
          RenameMap<string,int> positions=new RenameMap<string,int>();
          int position=0;
          foreach (IPropertyBag row in rows) {
            string catalogName=connection.GetCatalogName();
            string schemaName=connection.GetSchemaName();
            if ((multipleSchemas||multipleCatalogs)) {
              if (!(row.GetValue("BaseCatalogName")==null)) {
                catalogName=row.GetValue("BaseCatalogName");
              }
              if ((multipleSchemas&&!(row.GetValue("BaseSchemaName")==null))) {
                schemaName=row.GetValue("BaseSchemaName");
              }
            }
            if (!(row.GetValue("TableName")==null)) {
              // The table parameter is overwritten by the row's TableName, and keeps the last
              // value seen when a later row has none.
              table=row.GetValue("TableName");
            }
            string columnName=row.GetValue("ColumnName");
            string indexName=row.GetValue("IndexName");
            // IndexType falls back to 3 when the row gives no usable value; IsKey and IsUnique
            // default to false.
            int indexType=ExpressionUtil.ToInt(row.GetValue("IndexType"),3);
            bool isKey=ExpressionUtil.ToBoolean(row.GetValue("IsKey"),false);
            bool isUnique=ExpressionUtil.ToBoolean(row.GetValue("IsUnique"),false);
            // An unnamed index is named after its column, so column Id gives Id_Index.
            if ((ExpressionUtil.IsNullOrEmpty(indexName))) {
              indexName=columnName+"_Index";
            }
            // positions holds, for each index name, the position given to its latest column. The
            // first column of IX gets 1 and stores 1, and the second sees 1 and gets 2. IndexInfo
            // receives the value before the post-increment, and the next row reassigns position
            // anyway.
            if (!(!positions.Contains(indexName))) {
              position=positions.Get(indexName)+1;
            }else {
              position=1;
            }
            positions.Put(indexName,position);
            OrderedMap properties=new OrderedMap();
            indexes.Add(new EvdeFen.Sql.IndexInfo(GetCatalogOrDefault(catalogName),GetSchemaOrDefault(schemaName),table,indexName,columnName,isUnique,isKey,indexType,"A",(position++),properties));
          }
        }else {
          throw new UnsupportedException("Get_indexes is not supported.");
        }
        return indexes.ToTypedArray(typeof(EvdeFen.Sql.IndexInfo));
    }
    /// <summary>
    /// Script rows come first and the next object's procedures are appended after them. When
    /// sys_sps.rsd is absent only the chained results are returned, and with neither source the
    /// result is an empty array. Script rows whose catalog or schema do not match the filter are
    /// dropped.
    /// </summary>
    public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog,string schema,string procedure) {
        ColumnList<EvdeFen.Sql.SpInfo> procedures=new ColumnList<EvdeFen.Sql.SpInfo>();
        string script="sys_sps.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          ColumnList<IPropertyBag> rows=null;
          OrderedMap inputs=new OrderedMap();
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          if (!(schema==null)) {
            inputs.Put("SchemaName",schema);
          }
          if (!(procedure==null)) {
            inputs.Put("ProcedureName",procedure);
          }
          try {
            rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSYSTEMINFO);
          } catch (LogException ex) {
            object caseSensitive=connection.GetDbOption(EvdeFen.Sql.DbOptions.CaseSensitive);
            if ((caseSensitive!=null&&Convert.ToBoolean(caseSensitive)&&ExpressionUtil.AreEqual("404",ex.GetSource()))) {
              throw Localizer.WrapException(ex.GetSource(),ex.GetBaseMessage()+"\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.",ex,ProviderInfo.DataSourceName);
            }else {
              throw ex;
            }
          }
          foreach (IPropertyBag row in rows) {
            string catalogName=row.GetValue("BaseCatalogName");
            string schemaName=row.GetValue("BaseSchemaName");
            string procedureName=row.GetValue("ProcedureName");
            string procedureType=row.GetValue("ProcedureType");
            // A missing ProcedureType defaults to PROCEDURE.
            if ((ExpressionUtil.IsNullOrEmpty(procedureType))) {
              procedureType="PROCEDURE";
            }
            string description=row.GetValue("Description");
            // A null filter keeps every row, and a row with no BaseCatalogName or BaseSchemaName
            // is kept whatever the filter; otherwise StringUtil2.NamesMatch decides.
            bool catalogMatches=(catalog==null||catalogName==null||StringUtil2.NamesMatch(catalog,catalogName));
            bool schemaMatches=(schema==null||schemaName==null||StringUtil2.NamesMatch(schema,schemaName));
            if ((catalogMatches&&schemaMatches)) {
              // Passing null excludes nothing, so every non-null row value, including the ones
              // read above, is carried along as a name/value property pair.
              ColumnList<string> properties=GetOtherProperties(row,null);
              procedures.Add(new EvdeFen.Sql.SpInfo(GetCatalogOrDefault(catalogName),GetSchemaOrDefault(schemaName),procedureName,procedureType,description,properties));
            }
          }
        }
        if (!(nextAccess==null)) {
          EvdeFen.Sql.SpInfo[] nextProcedures=nextAccess.GetProcedures(catalog,schema,procedure);
          if (!(nextProcedures==null)) {
            foreach (EvdeFen.Sql.SpInfo info in nextProcedures) {
              procedures.Add(info);
            }
          }
        }
        return procedures.ToTypedArray(typeof(EvdeFen.Sql.SpInfo));
    }
    /// <summary>
    /// Falls back to the next object only when sys_spparams.rsd is absent; results from the two
    /// sources are never merged. Rows with an empty ProcedureName are skipped. Ordinals run 0, 1, 2
    /// across all kept rows in the order returned, without restarting for each procedure.
    /// </summary>
    public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog,string schema,string procedure) {
        string script="sys_spparams.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          OrderedMap inputs=new OrderedMap();
          IPropertyBag info=RowFactory.Create();
          info.SetValue("description","Stored procedure listing from sys script.");
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          if (!(procedure==null)) {
            inputs.Put("ProcedureName",procedure);
          }
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          if (!(schema==null)) {
            inputs.Put("SchemaName",schema);
          }
          ColumnList<IPropertyBag> rows=null;
          try {
            rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSYSTEMINFO);
          } catch (LogException ex) {
            object caseSensitive=connection.GetDbOption(EvdeFen.Sql.DbOptions.CaseSensitive);
            if ((caseSensitive!=null&&Convert.ToBoolean(caseSensitive)&&ExpressionUtil.AreEqual("404",ex.GetSource()))) {
              throw Localizer.WrapException(ex.GetSource(),ex.GetBaseMessage()+"\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.",ex,ProviderInfo.DataSourceName);
            }else {
              throw ex;
            }
          }
          int ordinal=0;
          ColumnList<EvdeFen.Sql.SpParameterInfo> parameters=new ColumnList<EvdeFen.Sql.SpParameterInfo>();
          {
            foreach (IPropertyBag row in rows) {
              string catalogName=row.GetValue("BaseCatalogName");
              string schemaName=row.GetValue("BaseSchemaName");
              string procedureName=row.GetValue("ProcedureName");
              if (!(ExpressionUtil.IsNullOrEmpty(procedureName))) {
                string parameterName=row.GetValue("ParameterName");
                string direction=row.GetValue("Direction");
                string dataTypeName=row.GetValue("DataTypeName");
                string columnSize=row.GetValue("ColumnSize");
                // A missing ColumnSize is sent as 2000.
                if ((ExpressionUtil.IsNullOrEmpty(columnSize))) {
                  columnSize="2000";
                }
                string numericScale=row.GetValue("NumericScale");
                string description=row.GetValue("Description");
                bool isRequired=ExpressionUtil.ToBoolean(row.GetValue("IsRequired"),false);
                ColumnList<string> properties=GetOtherProperties(row,null);
                parameters.Add(ColumnInfoFactory.CreateParameterInfo(GetCatalogOrDefault(catalogName),GetSchemaOrDefault(schemaName),procedureName,parameterName,direction,isRequired,dataTypeName,columnSize,numericScale,description,(ordinal++),properties));
              }
            }
          }
          return parameters.ToTypedArray(typeof(EvdeFen.Sql.SpParameterInfo));
        }else if (!(nextAccess==null)) {
          return nextAccess.GetProcedureParameters(catalog,schema,procedure);
        }else {
          return new EvdeFen.Sql.SpParameterInfo[0];
        }
    }
    /// <summary>
    /// Unless the flags tell CacheRules to skip conversion, date-time parameters are first
    /// converted using the configured source date-time format. CREATE, DROP and ALTER TABLE go to
    /// the DDL helpers; anything else runs through ExecuteQueryCore. A null result, such as a DDL
    /// helper finding no sys_tables.rsd, sends the query to the next object.
    /// </summary>
    public override EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query,EvdeFen.Sql.QueryParameterCollection parameters,int flags) {
        EvdeFen.Sql.IResultSet result=null;
        EvdeFen.Sql.SqlParser parser=query.GetQuery();
        if (!(CacheRules.SkipsConversion(flags))) {
          MetadataReader.ConvertDateTimeParameters(parser,parameters,SqlDialectRegistry.ConfigurationStore.GetConfigAsString(EvdeFen.Sql.DbOptions.SourceDatetimeStringFormat,EvdeFen.Sql.SqlValue.DEFAULTDATETIMEFORMAT));
        }
        if (!(parser.GetCreateTable()==null)) {
          result=CreateTable(query);
        }else if (!(parser.GetDrop()==null)) {
          result=DropTable(query);
        }else if (!(parser.GetAlterTable()==null)) {
          result=AlterTable(query);
        }else {
          int commandType=query.GetCommandType();
          string tableName=QueryDataAccessBase.GetTargetTableName(parser,commandType);
          // A deleted-table name is reduced to its base table name before it is passed to the
          // script.
          if ((EvdeFen.Sql.SqlUtilities.IsDeletedTable(tableName))) {
            tableName=ColumnInfoFactory.GetBaseTableName(tableName);
          }
          // Command type 1 that is not a stored-procedure call uses sys_data.rsd; every other
          // command uses sys_call.rsd.
          bool isDataQuery=(commandType==1&&!(parser.IsStoredProcedure()));
          string script;
          if ((isDataQuery)) {
            script=ExpressionUtil.CombinePath(connection.GetScriptLocation(),"sys_data.rsd");
          }else {
            script=ExpressionUtil.CombinePath(connection.GetScriptLocation(),"sys_call.rsd");
          }
          OrderedMap inputs;
          // When the raw query is used, no parameters are built and the script gets only the Table
          // entry added below.
          if ((MetadataReader.UsesRawQuery(connection,query))) {
            inputs=new OrderedMap();
          }else {
            inputs=new ParameterBuilder(connection).Build(query,parameters);
          }
          // If the builder returns null, no Table entry is added and null inputs go to
          // ExecuteQueryCore.
          if (!(inputs==null)) {
            inputs.Put("Table",tableName);
          }
          result=base.ExecuteQueryCore(query,parameters,flags,script,inputs);
        }
        if ((result==null)) {
          if (!(nextAccess==null)) {
            result=nextAccess.ExecuteQuery(query,parameters,flags);
          }
        }
        return result;
    }
    /// <summary>
    /// The next object is tested first, so its failure stops the test before the script runs. The
    /// script test runs sys_connect.rsd; without that script the method throws error 600, even if
    /// the next object's test succeeded.
    /// </summary>
    public override void TestConnection() {
        if (!(nextAccess==null)) {
          nextAccess.TestConnection();
        }
        string script="sys_connect.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          RunQueryPipeline(null,null,0,path,null,0,CallKind.GETCATALOGS);
        }else {
          throw Localizer.CreateException("600","This provider does not support testing connections.");
        }
    }
    /// <summary>
    /// Connects the next object first. sys_connect.rsd runs only when connection pooling is
    /// enabled, and its absence is not an error here. Then, when GenerateSchemaFiles is OnStart,
    /// schema files are generated for every table and view, guarded by the same flag as GetColumns.
    /// </summary>
    public override void Connect() {
        if (!(nextAccess==null)) {
          nextAccess.Connect();
        }
        // The double negation reads as IsOptionEnabled(UseConnectionPooling).
        if (!(!connection.IsOptionEnabled(EvdeFen.Sql.DbOptions.UseConnectionPooling))) {
          string script="sys_connect.rsd";
          if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
            string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
            RunQueryPipeline(null,null,0,path,null,0,CallKind.GETCATALOGS);
          }
        }
        if (!(generatingSchemaFiles)) {
          try {
            generatingSchemaFiles=true;
            string mode=connection.GetConnectionProperty("GenerateSchemaFiles");
            bool ignore=connection.GetBooleanProperty("_ignore_generateschemafiles",false);
            if ((ExpressionUtil.EqualsIgnoreCase("OnStart",mode)&&!(ignore))) {
              GenerateAllSchemaFiles(null,null);
            }
          }finally {
            generatingSchemaFiles=false;
          }
        }
    }
    /// <summary>
    /// Disconnects the next object before running sys_disconnect.rsd. Any exception from the script
    /// is logged, not thrown, but an exception from the next object's Disconnect is not caught
    /// here.
    /// </summary>
    public override void Disconnect() {
        if (!(nextAccess==null)) {
          nextAccess.Disconnect();
        }
        try {
          string script="sys_disconnect.rsd";
          if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
            string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
            OrderedMap inputs=new OrderedMap();
            RunQueryPipeline(null,null,0,path,inputs,0,CallKind.DELETE);
          }
        }catch (System.Exception ex) {
          connection.Log(ExceptionText.Describe(ex),0);
        }
    }
    /// <summary>
    /// Only calls the base implementation and adds no behaviour of its own.
    /// </summary>
    protected override EvdeFen.Sql.IResultSet ExecuteQueryCore(EvdeFen.Sql.SQLQuery query,EvdeFen.Sql.QueryParameterCollection parameters,int flags,string script,OrderedMap inputs) {
        EvdeFen.Sql.IResultSet result=base.ExecuteQueryCore(query,parameters,flags,script,inputs);
        return result;
    }
    /// <summary>
    /// Turns sys_tablecolumns.rsd rows into ColumnInfo objects. Visible columns get ordinals in row
    /// order. Hidden ones are collected separately and appended at the end, with ordinals
    /// continuing after the visible ones; when includeHidden is false, hidden rows are dropped.
    /// </summary>
    internal EvdeFen.Sql.ColumnInfo[] BuildColumnInfos(string table,ColumnList<IPropertyBag> rows,bool includeHidden) {
        ColumnList<EvdeFen.Sql.ColumnInfo> columns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
        ColumnList<EvdeFen.Sql.ColumnInfo> hiddenColumns=new ColumnList<EvdeFen.Sql.ColumnInfo>();
        int nextOrdinal=0;
        bool multipleSchemas=SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas);
        bool multipleCatalogs=SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs);
        bool normalizeSchema=connection.GetBooleanProperty("Normalizeschema",false);
        string catalogName=connection.GetCatalogName();
        string schemaName=connection.GetSchemaName();
        for (int index=0;index<rows.GetCount();index++) {
          IPropertyBag row=rows.Get(index);
          string dataTypeName=row.GetValue("DataTypeName");
          // DataTypeName wins, and SystemDataType is used only when it is empty; the chosen name
          // then passes through FilterIgnoredTypes.
          string typeName=(ExpressionUtil.IsNullOrEmpty(dataTypeName)) ? (row.GetValue("SystemDataType")) : (dataTypeName);
          typeName=FilterIgnoredTypes(typeName);
          string references=row.GetValue("References");
          bool hasReferences=!(ExpressionUtil.IsNullOrEmpty(references));
          bool isKey=ExpressionUtil.ToBoolean(row.GetValue("IsKey"),false);
          bool isReadOnly=ExpressionUtil.ToBoolean(row.GetValue("IsReadOnly"),false);
          bool isDbGenerated=ExpressionUtil.ToBoolean(row.GetValue("IsDBGenerated"),false);
          bool isAutoIncrement=ExpressionUtil.ToBoolean(row.GetValue("IsAutoIncrement"),false);
          string numericScale=row.GetValue("NumericScale");
          if ((numericScale==null)) {
            numericScale=row.GetValue("NumericScale");
          }
          // When NumericScale is missing, the scale falls back to decimal_digits and then to
          // scale.
          if ((numericScale==null)) {
            numericScale=row.GetValue("decimal_digits");
          }
          if ((numericScale==null)) {
            numericScale=row.GetValue("scale");
          }
          int dataType=ColumnInfoFactory.GetDataType(typeName);
          // GetSizes returns size, precision and scale in that order; its last argument is true
          // for key columns and for columns with a References value.
          int[] sizes=ColumnInfoFactory.GetSizes(connection,dataType,row.GetValue("ColumnSize"),numericScale,((isKey) ? (true) : (hasReferences)));
          int size=sizes[0];
          int precision=sizes[1];
          int scale=sizes[2];
          string nullable=row.GetValue("IsNullable");
          if ((nullable==null)) {
            nullable=row.GetValue("is_nullable");
          }
          // Nullability defaults to the opposite of IsKey: a key column with no IsNullable or
          // is_nullable value is not nullable, and any other column is.
          bool isNullable=ExpressionUtil.ToBoolean(nullable,!(isKey));
          string tableName;
          // Each row's own TableName is used only when multiple schemas or catalogs are supported
          // and it is non-empty; otherwise the table argument is used.
          if ((multipleSchemas)||(multipleCatalogs)) {
            tableName=row.GetValue("TableName");
            if ((ExpressionUtil.IsNullOrEmpty(tableName))) {
              tableName=table;
            }
          }else {
            tableName=table;
          }
          // IsOwnedByDB defaults to false for non-key columns and to IsReadOnly for key columns.
          bool isOwnedByDb=ExpressionUtil.ToBoolean(row.GetValue("IsOwnedByDB"),((!(isKey))) ? (false) : (isReadOnly));
          bool isHidden=ExpressionUtil.ToBoolean(row.GetValue("IsHidden"),false);
          // With Normalizeschema on, a column whose Normalized value parses as false is hidden; an
          // empty or unparseable Normalized value leaves it visible.
          if ((!(isHidden)&&normalizeSchema)) {
            string normalized=row.GetValue("Normalized");
            if ((!(ExpressionUtil.IsNullOrEmpty(normalized))&&!(ExpressionUtil.ToBoolean(normalized,true))))
              isHidden=true;
          }
          if ((!(includeHidden)&&isHidden))
            continue;
          string columnName=row.GetValue("ColumnName");
          if ((connection.UsesUpperCaseNames())) {
            if (!(columnName==null))
              columnName=columnName.ToUpper();
            if (!(tableName==null))
              tableName=tableName.ToUpper();
          }
          // Unlike GetIndexes, catalogName and schemaName live outside the loop, so a row without
          // BaseCatalogName keeps the value set by an earlier row rather than the connection
          // default.
          if ((multipleSchemas||multipleCatalogs)) {
            if (!(row.GetValue("BaseCatalogName")==null)) {
              catalogName=row.GetValue("BaseCatalogName");
            }
            if ((multipleSchemas&&!(row.GetValue("BaseSchemaName")==null))) {
              schemaName=row.GetValue("BaseSchemaName");
            }
          }
          // The ColumnInfo below is built from table, which takes the row's TableName when present
          // and otherwise the last value seen.
          if (!(row.GetValue("TableName")==null)) {
            table=row.GetValue("TableName");
          }
          if (!(row.GetValue("ColumnName")==null)) {
            columnName=row.GetValue("ColumnName");
          }
          // For rows V1, H, V2 (H hidden): V1 gets 0, H is held back, V2 gets 1, and the loop
          // after the rows gives H ordinal 2.
          int ordinal=(isHidden) ? (0) : (nextOrdinal++);
          int binaryDataType=ColumnInfoFactory.GetBinaryDataType(typeName);
          string description=row.GetValue("Description");
          // The keys read directly above are excluded so that the extra properties hold only the
          // row's other values.
          EnsureColumnMetadataKeys();
          ColumnList<string> properties=GetOtherProperties(row,columnMetadataKeys);
          if ((isHidden)) {
            EvdeFen.Sql.ColumnInfo column=new EvdeFen.Sql.ColumnInfo(0,catalogName,schemaName,table,columnName,dataType,binaryDataType,size,precision,scale,isDbGenerated,isOwnedByDb,isHidden,isNullable,isReadOnly,isKey,isAutoIncrement,description,references,properties);
            hiddenColumns.Add(column);
          }else {
            EvdeFen.Sql.ColumnInfo column=new EvdeFen.Sql.ColumnInfo(ordinal++,catalogName,schemaName,table,columnName,dataType,binaryDataType,size,precision,scale,isDbGenerated,isOwnedByDb,isHidden,isNullable,isReadOnly,isKey,isAutoIncrement,description,references,properties);
            columns.Add(column);
          }
        }
        // Hidden columns are copied with new ordinals that continue from nextOrdinal, so they
        // always follow the visible columns.
        foreach (EvdeFen.Sql.ColumnInfo hidden in hiddenColumns) {
          EvdeFen.Sql.ColumnInfo column=EvdeFen.Sql.ColumnInfo.CreateFrom(hidden,(nextOrdinal++),hidden.GetCatalogName(),hidden.GetSchemaName(),hidden.GetTableName(),hidden.GetTableAlias(),hidden.GetColumnName(),hidden.GetColumnAlias(),hidden.GetDataType(),hidden.GetBinaryDataType(),hidden.GetColumnSize(),hidden.GetPrecision(),hidden.GetScale(),hidden.GetIsDbGenerated(),hidden.GetIsOwnedByDB(),hidden.GetIsHidden(),hidden.GetIsNullable(),hidden.GetIsReadonly(),hidden.GetIsKey(),hidden.GetIsAutoIncrement(),hidden.GetDescription(),hidden.GetReference());
          columns.Add(column);
        }
        EvdeFen.Sql.ColumnInfo[] result=columns.ToTypedArray(typeof(EvdeFen.Sql.ColumnInfo));
        return result;
    }
    /// <summary>
    /// Returns null only when sys_tablecolumns.rsd is absent, which makes GetColumns fall back to
    /// the next object. When the connection's metadata is offline the script is not run and the
    /// columns are built from an empty row set, giving an empty array. Hidden columns are always
    /// included.
    /// </summary>
    private EvdeFen.Sql.ColumnInfo[] GetColumnsFromScript(string catalog,string schema,string table) {
        ColumnList<IPropertyBag> rows=new ColumnList<IPropertyBag>();
        string script="sys_tablecolumns.rsd";
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          OrderedMap inputs=new OrderedMap();
          if (!(table==null)) {
            inputs.Put("TableName",table);
          }
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          if (!(schema==null)) {
            inputs.Put("SchemaName",schema);
          }
          if (!(rows.GetCount()!=0||connection.IsMetadataOffline())) {
            try {
              rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSYSTEMINFO);
            } catch (LogException ex) {
              // Same case-sensitivity hint handling as in GetIndexes.
              object caseSensitive=connection.GetDbOption(EvdeFen.Sql.DbOptions.CaseSensitive);
              if ((caseSensitive!=null&&Convert.ToBoolean(caseSensitive)&&ExpressionUtil.AreEqual("404",ex.GetSource()))) {
                throw Localizer.WrapException(ex.GetSource(),ex.GetBaseMessage()+"\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.",ex,ProviderInfo.DataSourceName);
              }else {
                throw ex;
              }
            }
          }
          return this.BuildColumnInfos(table,rows,true);
        }else {
          return null;
        }
    }
    /// <summary>
    /// Shared by GetTables and GetViews: the kind selects sys_views.rsd with type VIEW or
    /// sys_tables.rsd with type TABLE. Returns null when that script is absent so callers can fall
    /// back. Otherwise it returns the rows that match the catalog and schema filters, using the
    /// same matching rules as GetProcedures.
    /// </summary>
    private EvdeFen.Sql.TableInfo[] GetTableInfos(string catalog,string schema,string table,TableKind kind) {
        string script;
        string tableType;
        if ((kind==TableKind.View)) {
          script="sys_views.rsd";
          tableType="VIEW";
        }else {
          script="sys_tables.rsd";
          tableType="TABLE";
        }
        if (!(!ExpressionUtil.FileExists(ExpressionUtil.CombinePath(connection.GetScriptLocation(),script))&&!GetSchemaResolver().HasScript(script))) {
          string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
          OrderedMap inputs=new OrderedMap();
          if (!(catalog==null)) {
            inputs.Put("CatalogName",catalog);
          }
          if (!(schema==null)) {
            inputs.Put("SchemaName",schema);
          }
          if (!(table==null)) {
            inputs.Put("TableName",table);
          }
          ColumnList<IPropertyBag> rows=null;
          ColumnList<EvdeFen.Sql.TableInfo> tables=new ColumnList<EvdeFen.Sql.TableInfo>();
          if (!(rows!=null&&!(rows.GetCount()<1))) {
            try {
              rows=RunQueryPipeline(null,null,0,path,inputs,0,CallKind.GETSYSTEMINFO);
            } catch (LogException ex) {
              object caseSensitive=connection.GetDbOption(EvdeFen.Sql.DbOptions.CaseSensitive);
              if ((caseSensitive!=null&&Convert.ToBoolean(caseSensitive)&&ExpressionUtil.AreEqual("404",ex.GetSource()))) {
                throw Localizer.WrapException(ex.GetSource(),ex.GetBaseMessage()+"\r\nHint: {0} identifiers are case-sensitive. Please make sure that the catalog, schema, table and procedure names are spelled in the correct case.",ex,ProviderInfo.DataSourceName);
              }else {
                throw ex;
              }
            }
          }
          // Table names listed under ReplicationSkipGetDeleted are stored lower-cased and compared
          // with ToLowerKey of each row's table name, so a listed table gets SupportGetDeleted
          // false even when its row says true.
          OrderedMap skipGetDeleted=new OrderedMap();
          foreach (string skipTable in SqlDialectRegistry.ConfigurationStore.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.ReplicationSkipGetDeleted)) {
            skipGetDeleted.Put(skipTable.ToLower(),true);
          }
          foreach (IPropertyBag row in rows) {
            string catalogName=row.GetValue("BaseCatalogName");
            string schemaName=row.GetValue("BaseSchemaName");
            string tableName=row.GetValue("TableName");
            string description=row.GetValue("Description");
            bool isHidden=ExpressionUtil.ToBoolean(row.GetValue("IsHidden"),false);
            bool catalogMatches=(catalog==null||catalogName==null||StringUtil2.NamesMatch(catalog,catalogName));
            bool schemaMatches=(schema==null||schemaName==null||StringUtil2.NamesMatch(schema,schemaName));
            if ((catalogMatches&&schemaMatches)) {
              bool supportGetDeleted=ExpressionUtil.ToBoolean(row.GetValue("SupportGetDeleted"),true);
              if ((supportGetDeleted)) {
                string key=ExpressionUtil.ToLowerKey(tableName);
                if ((skipGetDeleted.ContainsKey(key))) {
                  supportGetDeleted=false;
                }
              }
              // The resolved flag is written back into the row as true or false, so it appears
              // among the table's extra properties.
              row.SetValue("SupportGetDeleted",((supportGetDeleted) ? ("true") : ("false")));
              ColumnList<string> properties=GetOtherProperties(row,null);
              tables.Add(new EvdeFen.Sql.TableInfo(GetCatalogOrDefault(catalogName),GetSchemaOrDefault(schemaName),tableName,tableType,null,description,isHidden,properties));
            }
          }
          return tables.ToTypedArray(typeof(EvdeFen.Sql.TableInfo));
        }else {
          return null;
        }
    }
    /// <summary>
    /// Returns null when sys_tables.rsd is absent, which makes ExecuteQuery pass the statement to
    /// the next object. The inputs carry the table name, the original SQL text and per-column
    /// lists. Unless checks are skipped, the script's info:methods must include post and the table
    /// must not already exist, with IF NOT EXISTS turning a clash into an empty result.
    /// </summary>
    private ResultSetBase CreateTable(EvdeFen.Sql.SQLQuery query) {
        EvdeFen.Sql.SqlParser parser=query.GetQuery();
        string script="sys_tables.rsd";
        string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
        if (!(new FileInfoProvider(path).Exists()||GetSchemaResolver().HasScript(script))) {
          return null;
        }
        EvdeFen.Sql.SqlCreateTableStatement statement=parser.GetCreateTable();
        OrderedMap inputs=new OrderedMap();
        inputs.Put("table",statement.GetTableName());
        inputs.Put("query",parser.GetOriginal());
        AddColumnDefinitions(inputs,statement.GetColumnDefinitions(),false);
        bool skipCheck=false;
        // The support and existence checks are skipped when the DDLCapabilities list is null or
        // contains CREATE after trimming, so an entry such as " CREATE " also counts.
        string[] capabilities=SqlDialectRegistry.ConfigurationStore.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.DDLCapabilities,new string[0]);
        if ((capabilities==null)) {
          skipCheck=true;
        }else {
          foreach (string capability in capabilities) {
            string trimmed=capability.Trim();
            if ((ExpressionUtil.AreEqual("CREATE",trimmed))) {
              skipCheck=true;
              break;
            }
          }
        }
        if (!(skipCheck)) {
          // Only the first metadata row is read for the methods the script declares.
          IPropertyBag info=ExecuteMetadataQuery(script,true).Get(0);
          string methods=info.GetValue("info:methods");
          if (!(methods!=null&&methods.ToLower().Contains("post"))) {
            throw Localizer.CreateException("ExecuteException","The query cannot be executed: [CREATE TABLE] is not supported.");
          }
          // The existence lookup uses only the table name, with null catalog and schema.
          TableInfoList existing=connection.FindTables(null,null,statement.GetTableName());
          if (existing.GetCount()>0) {
            if ((statement.GetCreateIfNotExists())) {
              return new EmptyResultSet();
            }else {
              throw Localizer.CreateException("ExecuteException","The table [{0}] already exists.",statement.GetTableName());
            }
          }
        }
        // The script runs with the statement wrapped in a new SQLQuery; the result always reports
        // zero affected rows.
        RunQueryPipeline(new EvdeFen.Sql.SQLQuery(parser,1,null,null),null,0,script,inputs,1,CallKind.GETTABLES);
        return new RowCountResult(0);
    }
    /// <summary>
    /// Mirrors CreateTable: checks are skipped when DDLCapabilities is null or contains DROP.
    /// Otherwise info:methods must include delete and the table must exist, looked up by catalog,
    /// schema and name, with IF EXISTS turning a missing table into an empty result.
    /// </summary>
    private ResultSetBase DropTable(EvdeFen.Sql.SQLQuery query) {
        EvdeFen.Sql.SqlParser parser=query.GetQuery();
        string script="sys_tables.rsd";
        string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
        if (!(new FileInfoProvider(path).Exists()||GetSchemaResolver().HasScript(script))) {
          return null;
        }
        EvdeFen.Sql.SqlDropStatement statement=parser.GetDrop();
        OrderedMap inputs=new OrderedMap();
        inputs.Put("table",statement.GetTableName());
        inputs.Put("query",parser.GetOriginal());
        bool skipCheck=false;
        string[] capabilities=SqlDialectRegistry.ConfigurationStore.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.DDLCapabilities,new string[0]);
        if ((capabilities==null)) {
          skipCheck=true;
        }else {
          foreach (string capability in capabilities) {
            string trimmed=capability.Trim();
            if ((ExpressionUtil.AreEqual("DROP",trimmed))) {
              skipCheck=true;
              break;
            }
          }
        }
        if (!(skipCheck)) {
          IPropertyBag info=ExecuteMetadataQuery(script,true).Get(0);
          string methods=info.GetValue("info:methods");
          if (!(methods!=null&&methods.ToLower().Contains("delete"))) {
            throw Localizer.CreateException("ExecuteException","The query cannot be executed: [DROP TABLE] is not supported.");
          }
          EvdeFen.Sql.SqlTable target=statement.GetTable();
          TableInfoList existing=connection.FindTables(target.GetCatalog(),target.GetSchema(),target.GetName());
          if (!(existing.GetCount()>0)) {
            if ((statement.GetDropIfExist())) {
              return new EmptyResultSet();
            }else {
              throw Localizer.CreateException("ExecuteException","The table [{0}] does not exist.",statement.GetTableName());
            }
          }
        }
        RunQueryPipeline(new EvdeFen.Sql.SQLQuery(parser,1,null,null),null,0,script,inputs,3,CallKind.GETTABLES);
        return new RowCountResult(0);
    }
    /// <summary>
    /// Mirrors DropTable, using the ALTER capability and requiring merge in info:methods; IF EXISTS
    /// turns a missing table into an empty result.
    /// </summary>
    private ResultSetBase AlterTable(EvdeFen.Sql.SQLQuery query) {
        EvdeFen.Sql.SqlParser parser=query.GetQuery();
        string script="sys_tables.rsd";
        string path=ExpressionUtil.CombinePath(connection.GetScriptLocation(),script);
        if (!(new FileInfoProvider(path).Exists()||GetSchemaResolver().HasScript(script))) {
          return null;
        }
        EvdeFen.Sql.SqlAlterTableStatement statement=parser.GetAlterTable();
        OrderedMap inputs=new OrderedMap();
        inputs.Put("table",statement.GetTableName());
        inputs.Put("query",parser.GetOriginal());
        EvdeFen.Sql.AlterTableAction action=statement.GetAlterTableAction();
        // The alter option is sent as ADD COLUMN, ALTER COLUMN or DROP COLUMN; any other option
        // leaves alteroption unset.
        switch(action.GetAlterOption()){
        case EvdeFen.Sql.SqlAlterOptions.ADD_COLUMN:
        inputs.Put("alteroption","ADD COLUMN");
        break;
        case EvdeFen.Sql.SqlAlterOptions.ALTER_COLUMN:
        inputs.Put("alteroption","ALTER COLUMN");
        break;
        case EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN:
        inputs.Put("alteroption","DROP COLUMN");
        break;
        }
        AddColumnDefinitions(inputs,action.GetColumnDefinitions(),action.GetAlterOption()==EvdeFen.Sql.SqlAlterOptions.DROP_COLUMN);
        bool skipCheck=false;
        string[] capabilities=SqlDialectRegistry.ConfigurationStore.GetConfigAsStringArray(EvdeFen.Sql.DbOptions.DDLCapabilities,new string[0]);
        if ((capabilities==null)) {
          skipCheck=true;
        }else {
          foreach (string capability in capabilities) {
            string trimmed=capability.Trim();
            if ((ExpressionUtil.AreEqual("ALTER",trimmed))) {
              skipCheck=true;
              break;
            }
          }
        }
        if (!(skipCheck)) {
          IPropertyBag info=ExecuteMetadataQuery(script,true).Get(0);
          string methods=info.GetValue("info:methods");
          if (!(methods!=null&&methods.ToLower().Contains("merge"))) {
            throw Localizer.CreateException("ExecuteException","The query cannot be executed: [ALTER TABLE] is not supported.");
          }
          EvdeFen.Sql.SqlTable target=statement.GetTable();
          TableInfoList existing=connection.FindTables(target.GetCatalog(),target.GetSchema(),target.GetName());
          if (!(existing.GetCount()>0)) {
            if ((statement.HasIfExists())) {
              return new EmptyResultSet();
            }else {
              throw Localizer.CreateException("ExecuteException","The table [{0}] does not exist.",statement.GetTableName());
            }
          }
        }
        RunQueryPipeline(new EvdeFen.Sql.SQLQuery(parser,1,null,null),null,0,script,inputs,2,CallKind.GETTABLES);
        return new RowCountResult(0);
    }
    /// <summary>
    /// Spreads the column definitions into parallel lists, one per attribute, so the nth entry of
    /// each list describes the nth column; booleans are sent as the strings true and false. With
    /// null definitions no column inputs are added.
    /// </summary>
    private static void AddColumnDefinitions(OrderedMap inputs,EvdeFen.Sql.SqlCollection<EvdeFen.Sql.SqlColumnDefinition> definitions,bool dropColumns) {
        if (!(definitions==null)) {
          ColumnList<string> columnNames=new ColumnList<string>();
          ColumnList<string> dataTypes=new ColumnList<string>();
          ColumnList<string> providerDataTypes=new ColumnList<string>();
          ColumnList<string> keys=new ColumnList<string>();
          ColumnList<string> columnSizes=new ColumnList<string>();
          ColumnList<string> scales=new ColumnList<string>();
          ColumnList<string> nullables=new ColumnList<string>();
          ColumnList<string> defaults=new ColumnList<string>();
          ColumnList<string> autoIncrements=new ColumnList<string>();
          foreach (EvdeFen.Sql.SqlColumnDefinition definition in definitions) {
            columnNames.Add(definition.ColumnName);
            dataTypes.Add(definition.DataType);
            providerDataTypes.Add(definition.ProviderDataType);
            keys.Add(((definition.IsKey) ? ("true") : ("false")));
            columnSizes.Add(definition.ColumnSize);
            scales.Add(definition.Scale);
            nullables.Add(((definition.IsNullable) ? ("true") : ("false")));
            defaults.Add(definition.DefaultValue);
            autoIncrements.Add(definition.AutoIncrement);
          }
          inputs.Put("columnname",columnNames);
          inputs.Put("datatype",dataTypes);
          inputs.Put("rsbdatatype",providerDataTypes);
          inputs.Put("iskey",keys);
          inputs.Put("columnsize",columnSizes);
          inputs.Put("scale",scales);
          inputs.Put("isnullable",nullables);
          inputs.Put("columndefault",defaults);
          inputs.Put("autoincrement",autoIncrements);
        }
    }
    /// <summary>
    /// Copies the first value of each key in the row, skipping keys whose first value is null.
    /// </summary>
    private static OrderedMap ToMap(IPropertyBag row) {
        OrderedMap map=new OrderedMap();
        string[] keys=row.GetKeys();
        for (int index=0;index<keys.Length;index++) {
          string key=keys[index];
          if (!(row.GetValueAt(key,0)==null)) {
            map.Put(key,row.GetValueAt(key,0));
          }
        }
        OrderedMap result=map;
        return result;
    }
    /// <summary>
    /// Flattens a row into alternating name and value entries, so Owner=dbo and Rows=10 become
    /// [Owner, dbo, Rows, 10], leaving out names in excluded and null values. Uses the row's
    /// hashtable when it has one, so order follows that table, otherwise the key array. Returns
    /// null when the row has no keys at all, but a list, possibly empty, otherwise.
    /// </summary>
    private static ColumnList<string> GetOtherProperties(IPropertyBag row,string[] excluded) {
        if (row.HasTable()) {
          System.Collections.Hashtable table=row.GetTable();
          if (table.Count>0) {
            // Capacity is twice the key count because each kept entry takes two slots.
            ColumnList<string> properties=new ColumnList<string>(table.Count*2);
            foreach (object key in table.Keys) {
              bool skip=false;
              if (!(excluded==null)) {
                for (int index=0;index<excluded.Length;index++) {
                  if ((ExpressionUtil.AreEqual(excluded[index],((string)key)))) {
                    skip=true;
                    break;
                  }
                }
              }
              if (skip)
                continue;
              string value=row.GetValueAt(((string)key),0);
              if (!(value==null)) {
                properties.Add(((string)key));
                properties.Add(value);
              }
            }
            return properties;
          }
        }else {
          string[] keys=row.GetKeys();
          if (keys.Length>0) {
            ColumnList<string> properties=new ColumnList<string>(keys.Length*2);
            foreach (string key in keys) {
              bool skip=false;
              if (!(excluded==null)) {
                for (int index=0;index<excluded.Length;index++) {
                  if ((ExpressionUtil.AreEqual(excluded[index],key))) {
                    skip=true;
                    break;
                  }
                }
              }
              if (skip)
                continue;
              string value=row.GetValueAt(key,0);
              if (!(value==null)) {
                properties.Add(key);
                properties.Add(value);
              }
            }
            return properties;
          }
        }
        return null;
    }
    /// <summary>
    /// Builds the exclusion list on first use and reuses the same array afterwards.
    /// </summary>
    private static void EnsureColumnMetadataKeys() {
        if ((columnMetadataKeys==null)) {
          string[] keys=new string[18];
          keys[0]="IsKey";
          keys[1]="IsReadOnly";
          keys[2]="IsDBGenerated";
          keys[3]="IsAutoIncrement";
          keys[4]="NumericScale";
          keys[5]="ColumnSize";
          keys[6]="IsNullable";
          keys[7]="TableName";
          keys[8]="IsOwnedByDB";
          keys[9]="IsHidden";
          keys[10]="ColumnName";
          keys[11]="BaseCatalogName";
          keys[12]="BaseSchemaName";
          keys[13]="Description";
          keys[14]="References";
          keys[15]="DataTypeName";
          keys[16]="decimal_digits";
          keys[17]="scale";
          columnMetadataKeys=keys;
        }
    }
    /// <summary>
    /// Writes a table.rsd schema file under the script location (table Orders gives Orders.rsd) by
    /// running CreateSchema.rsb. It returns early when GetSchemaStatus reports the schema up to
    /// date; if that status check throws, generation goes ahead. A failure while running the script
    /// is logged, not thrown.
    /// </summary>
    private void GenerateSchemaFile(string catalog,string schema,string table) {
        string scriptName="CreateSchema";
        string fileName=table+".rsd";
        try {
          SchemaStatus status=ColumnInfoFactory.GetSchemaStatus(connection.GetScriptLocation(),GetSchemaResolver(),table);
          if ((status==SchemaStatus.UpToDate)) {
            return;
          }
        }catch (System.Exception) {
        }
        OrderedMap inputs=new OrderedMap();
        string fileKey="FileName";
        inputs.Put("TableName",table);
        inputs.Put(fileKey,ExpressionUtil.CombinePath(connection.GetScriptLocation(),fileName));
        // Schema and catalog inputs are added only when the configuration supports multiple
        // schemas or catalogs, falling back to the connection's schema and catalog properties when
        // the arguments are empty.
        if ((SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas))) {
          if ((ExpressionUtil.IsNullOrEmpty(schema))) {
            schema=connection.GetConnectionProperty("schema");
          }
          inputs.Put("SchemaName",schema);
        }
        if ((SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs))) {
          if ((ExpressionUtil.IsNullOrEmpty(catalog))) {
            catalog=connection.GetConnectionProperty("catalog");
          }
          inputs.Put("CatalogName",catalog);
        }
        try {
          // Enter and Exit bracket the script run, with Exit in finally so it runs even when the
          // script fails.
          QueryDataAccessBase.GenerateSchemaFilesOption.Enter();
          RunQueryPipeline(null,null,0,scriptName+".rsb",inputs,1,CallKind.GETTABLES);
        } catch (System.Exception ex) {
          connection.Log(ExpressionUtil.GetExceptionText(ex),0);
        }finally {
          QueryDataAccessBase.GenerateSchemaFilesOption.Exit();
        }
    }
    /// <summary>
    /// Lists tables and views through the connection, logging any failure of either listing and
    /// treating that list as empty. It then generates a file for each entry whose type is TABLE or
    /// VIEW respectively, compared case-insensitively, and skips entries of any other type.
    /// </summary>
    private void GenerateAllSchemaFiles(string catalog,string schema) {
        EvdeFen.Sql.TableInfo[] tables=new EvdeFen.Sql.TableInfo[0];
        EvdeFen.Sql.TableInfo[] views=new EvdeFen.Sql.TableInfo[0];
        try {
          tables=connection.GetTables(catalog,schema,null);
        }catch (System.Exception ex) {
          connection.Log(ex,0);
        }
        try {
          views=connection.GetViews(catalog,schema,null);
        }catch (System.Exception ex) {
          connection.Log(ex,0);
        }
        for (int index=0;index<tables.Length;index++) {
          EvdeFen.Sql.TableInfo info=tables[index];
          if ((ExpressionUtil.EqualsIgnoreCase("TABLE",info.GetTableType()))) {
            this.GenerateSchemaFile(info.GetCatalogName(),info.GetSchemaName(),info.GetTableName());
          }
        }
        for (int index=0;index<views.Length;index++) {
          EvdeFen.Sql.TableInfo info=views[index];
          if ((ExpressionUtil.EqualsIgnoreCase("VIEW",info.GetTableType()))) {
            this.GenerateSchemaFile(info.GetCatalogName(),info.GetSchemaName(),info.GetTableName());
          }
        }
    }
  }
}
