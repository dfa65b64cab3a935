/*
 * Front end of a metadata cache: a CacheStore tree for catalogs, schemas, tables, views and
 * procedures, plus flat maps for columns, indexes and procedure parameters keyed by BuildCacheKey
 * strings. Add and Set methods fill in missing catalog and schema names from each object's own
 * metadata or the constructor defaults before storing. Get methods map the caller's names the same
 * way and return null when the cache cannot answer. ApplyState sets the Persist-aware states that
 * allow whole listings, ClearIfExpired drops everything once the store outlives expireSeconds, and
 * GetLock hands out one lock object per normalized name key.
 */
using System;

using EvdeFen.Sql;

namespace Licensing {
  internal sealed class MetadataCache {
    #region Members
    private string defaultSchema;
    private string defaultCatalog;
    private CacheStore store;
    /// <summary>
    /// Starts at 1 in the constructor and changes only through Acquire and Release; Clone starts
    /// its copy at 1 again.
    /// </summary>
    private int refCount;
    /// <summary>
    /// Passed to CacheStore.IsExpired, which compares it times 1000 with the store's age.
    /// </summary>
    private int expireSeconds;
    /// <summary>
    /// Not replaced by ClearIfExpired, so lock objects outlive cache resets; Clone gives its copy a
    /// new empty map.
    /// </summary>
    private RenameMap<string, object> locks = new RenameMap<string, object>();
    /// <summary>
    /// These three maps sit beside the store tree and have no states of their own: a key that is
    /// present counts as cached, including keys that hold empty arrays.
    /// </summary>
    private RenameMap<string, CacheEntry> indexCache = new RenameMap<string, CacheEntry>();
    private RenameMap<string, CacheEntry> columnCache = new RenameMap<string, CacheEntry>();
    private RenameMap<string, CacheEntry> parameterCache = new RenameMap<string, CacheEntry>();
    #endregion
    #region Constructors
    public MetadataCache(string catalog, string schema, int expireTime)
    {
            defaultSchema = schema;
            defaultCatalog = catalog;
            store = new CacheStore();
            expireSeconds = expireTime;
            refCount = 1;
        }
        #endregion
        #region Static Functions
        /// <summary>
        /// Upper-cases the name so keys ignore case, and maps null to the empty string, so a null
        /// name and an empty one share a key.
        /// </summary>
        public static string NormalizeKey(string name)
    {
            string ret = name == null ? "" : name.ToUpper();
            return ret;
        }

        /// <summary>
        /// Each part is appended only when ExpressionUtil.qV does not hold for it, but the "\0"
        /// after each part is always written, so positions stay fixed: catalog db, schema dbo, name
        /// t1 give DB\0DBO\0T1\0, and a skipped schema gives DB\0\0T1\0. The whole key is
        /// upper-cased.
        /// </summary>
        public static string BuildCacheKey(string cat, string schema, string name)
    {
            CharBuffer tmp = new CharBuffer();
            if (!(ExpressionUtil.qV(cat))) {
                tmp.cw(cat);
            }
            tmp.cw("\0");
            if (!(ExpressionUtil.qV(schema))) {
                tmp.cw(schema);
            }
            tmp.cw("\0");
            if (!(ExpressionUtil.qV(name))) {
                tmp.cw(name);
            }
            tmp.cw("\0");
            string ret = tmp.ToString().ToUpper();
            return ret;
        }
        #endregion
        #region Instance Functions
        public void AddCatalogs(string[] catalogs)
    {
            this.store.AddCatalogs(catalogs);
        }

        /// <summary>
        /// Passes null for every name, which CacheStore.GetObjects only answers when the store
        /// State is Persist; otherwise the caller gets null rather than an empty array.
        /// </summary>
        public string[] GetCatalogNames()
    {
            ColumnList<object> ret = store.GetObjects(CachingDataAccess.MetadataKind.Catalog, null, null, null);
            if (ret == null) {
                return null;
            }
            string[] names = new string[ret.K()];
            for (int i = 0; i < names.Length; i++) {
                names[i] = (string)ret.LN(i);
            }
            return names;
        }

        /// <summary>
        /// Schemas are stored with the schema name in the name slot and null as schema, which is
        /// what CatalogEntry.AddSchemaObject reads for the Schema kind; the catalog comes from the
        /// SchemaInfo itself, else from cat, else from the default.
        /// </summary>
        public void AddSchemas(string cat, EvdeFen.Sql.SchemaInfo[] schemas)
    {
            for (int i = 0; i < schemas.Length; i++) {
                EvdeFen.Sql.SchemaInfo schema = schemas[i];
                string catalog = this.ResolveCatalog(cat, schema.GetCatalogName());
                string schemaName = schema.GetSchemaName();

                this.store.AddObject(CachingDataAccess.MetadataKind.Schema, catalog, null, schemaName, schema);
            }
        }

        public EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog)
    {

            ColumnList<object> schemaList = this.store.GetObjects(CachingDataAccess.MetadataKind.Schema, catalog, null, null);
            if (schemaList == null) {
                return null;
            }
            EvdeFen.Sql.SchemaInfo[] ret = new EvdeFen.Sql.SchemaInfo[schemaList.K()];
            for (int i = 0; i < ret.Length; i++) {
                ret[i] = (EvdeFen.Sql.SchemaInfo)schemaList.LN(i);
            }
            return ret;
        }

        /// <summary>
        /// Each table is filed under its own catalog and schema when ResolveCatalog and
        /// ResolveSchema accept them, falling back to the arguments and then the defaults, so one
        /// call may spread tables over several schemas.
        /// </summary>
        public void AddTables(string cat, string schema, EvdeFen.Sql.TableInfo[] tList)
    {
            for (int i = 0; i < tList.Length; i++) {
                TableInfo table = tList[i];
                string catalog = this.ResolveCatalog(cat, table.GetCatalogName());
                string schemaName = this.ResolveSchema(schema, table.GetSchemaName());

                this.store.AddObject(CachingDataAccess.MetadataKind.Table, catalog, schemaName, table.GetTableName(), table);
            }
        }

        /// <summary>
        /// Unless the configuration value for SupportsMultipleCatalogs (or SupportsMultipleSchemas)
        /// is true, the caller's cat (or schema) is replaced by the default, so the argument is
        /// ignored. A null name asks for all tables, which needs Persist states down the tree.
        /// </summary>
        public EvdeFen.Sql.TableInfo[] GetTables(string cat, string schema, string name)
    {
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))) {
                cat = this.defaultCatalog;
            }
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false))) {
                schema = defaultSchema;
            }
            ColumnList<object> tables = this.store.GetObjects(CachingDataAccess.MetadataKind.Table, cat, schema, name);
            if (tables == null) {
                return null;
            }
            EvdeFen.Sql.TableInfo[] ret = new EvdeFen.Sql.TableInfo[tables.K()];
            for (int i = 0; i < ret.Length; i++) {
                ret[i] = (EvdeFen.Sql.TableInfo)tables.LN(i);
            }
            return ret;
        }

        /// <summary>
        /// Same resolution as AddTables, filed under the View kind so a view and a table of one
        /// name stay apart.
        /// </summary>
        public void AddViews(string cat, string schema, EvdeFen.Sql.TableInfo[] tList)
    {
            for (int i = 0; i < tList.Length; i++) {
                EvdeFen.Sql.TableInfo view = tList[i];
                string catalog = this.ResolveCatalog(cat, view.GetCatalogName());
                string schemaName = this.ResolveSchema(schema, view.GetSchemaName());

                this.store.AddObject(CachingDataAccess.MetadataKind.View, catalog, schemaName, view.GetTableName(), view);
            }
        }

        /// <summary>
        /// Mirrors GetTables for the View kind, with the same configuration-driven replacement of
        /// cat and schema.
        /// </summary>
        public EvdeFen.Sql.TableInfo[] GetViews(string cat, string schema, string name)
    {
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))) {
                cat = this.defaultCatalog;
            }
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false))) {
                schema = defaultSchema;
            }
            ColumnList<object> views = this.store.GetObjects(CachingDataAccess.MetadataKind.View, cat, schema, name);
            if (views == null) {
                return null;
            }
            EvdeFen.Sql.TableInfo[] ret = new EvdeFen.Sql.TableInfo[views.K()];
            for (int i = 0; i < ret.Length; i++) {
                ret[i] = (EvdeFen.Sql.TableInfo)views.LN(i);
            }
            return ret;
        }

        /// <summary>
        /// Same resolution as AddTables for the SP kind, keyed by GetProcedureName; GetProcedures
        /// reads them back as GetTables does.
        /// </summary>
        public void AddProcedures(string cat, string schema, EvdeFen.Sql.SpInfo[] spList)
    {
            for (int i = 0; i < spList.Length; i++) {
                EvdeFen.Sql.SpInfo sp = spList[i];
                string catalog = this.ResolveCatalog(cat, sp.GetCatalogName());
                string schemaName = this.ResolveSchema(schema, sp.GetSchemaName());

                this.store.AddObject(CachingDataAccess.MetadataKind.SP, catalog, schemaName, sp.GetProcedureName(), sp);
            }
        }

        public EvdeFen.Sql.SpInfo[] GetProcedures(string cat, string schema, string name)
    {
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false))) {
                cat = this.defaultCatalog;
            }
            if (!(SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false))) {
                schema = defaultSchema;
            }
            ColumnList<object> sps = this.store.GetObjects(CachingDataAccess.MetadataKind.SP, cat, schema, name);
            if (sps == null) {
                return null;
            }
            EvdeFen.Sql.SpInfo[] ret = new EvdeFen.Sql.SpInfo[sps.K()];
            for (int i = 0; i < ret.Length; i++) {
                ret[i] = (EvdeFen.Sql.SpInfo)sps.LN(i);
            }
            return ret;
        }

        /// <summary>
        /// Unlike GetTables, a null cat or schema is replaced by the default whatever the
        /// configuration says. With a name, only the exact key is looked up and a miss gives null.
        /// </summary>
        public EvdeFen.Sql.ColumnInfo[] GetColumns(string cat, string schema, string name)
    {
            if (cat == null) {
                cat = this.defaultCatalog;
            }
            if (schema == null) {
                schema = defaultSchema;
            }
            string key = BuildCacheKey(cat, schema, name);
            if (name != null) {
                return (!(columnCache.ContainsKey(key))) ? null : (ColumnInfo[])columnCache.h(key).s;
            }
            // With a null name, preKeySP is derived from the key for catalog and schema alone, and
            // every columnCache key that ExpressionUtil.a accepts against it contributes all its
            // columns, so columns of several tables can come back together; no match gives null.
            ColumnList<EvdeFen.Sql.ColumnInfo> colList = null;
            string preKey = BuildCacheKey(cat, schema, null);
            string preKeySP = StringUtil2.i(preKey, 0, (preKey.Length - 1));
            {
                PIN tableIt = columnCache.T();
                while (tableIt.cm()) {
                    string tableName = (string)tableIt.OZ();
                    if (ExpressionUtil.a(tableName, preKeySP, false)) {
                        if ((colList == null)) {
                            colList = new ColumnList<EvdeFen.Sql.ColumnInfo>();
                        }
                        EvdeFen.Sql.ColumnInfo[] colListAsArray = (EvdeFen.Sql.ColumnInfo[])columnCache.h(tableName).s;
                        for (int i = 0; i < colListAsArray.Length; i++) {
                            EvdeFen.Sql.ColumnInfo col = colListAsArray[i];
                            colList.Add(col);
                        }
                    }
                }
            }
            return (colList == null) ? null : colList.s();
        }

        /// <summary>
        /// Plain key lookup after defaulting cat and schema; a cached empty array is returned as
        /// such, which differs from the null of a miss.
        /// </summary>
        public SpParameterInfo[] GetProcedureParameters(string cat, string schema, string name)
    {
            if (cat == null) {
                cat = this.defaultCatalog;
            }
            if (schema == null) {
                schema = defaultSchema;
            }
            string key = BuildCacheKey(cat, schema, name);
            return (!(parameterCache.ContainsKey(key))) ? null : (SpParameterInfo[])parameterCache.h(key).s;
        }

        /// <summary>
        /// Same lookup as GetProcedureParameters, over indexCache.
        /// </summary>
        public EvdeFen.Sql.IndexInfo[] GetIndexes(string cat, string schema, string name)
    {
            if (cat == null) {
                cat = this.defaultCatalog;
            }
            if (schema == null) {
                schema = defaultSchema;
            }
            string key = BuildCacheKey(cat, schema, name);
            return (!(indexCache.ContainsKey(key))) ? null : (EvdeFen.Sql.IndexInfo[])indexCache.h(key).s;
        }

        /// <summary>
        /// A null or empty list still caches an empty array, so the lookup can tell known-none from
        /// not-cached.
        /// </summary>
        public void SetIndexes(string cat, string schema, string name, EvdeFen.Sql.IndexInfo[] indexList)
    {
            if ((indexList == null || indexList.Length == 0)) {
                string emptyKey = BuildCacheKey(this.ResolveCatalog(cat, null), this.ResolveSchema(schema, null), name);
                this.PutIndexes(emptyKey, new EvdeFen.Sql.IndexInfo[0]);
                return;
            }

            // Catalog and schema for the key come from the first index only, with the fallbacks of
            // ResolveCatalog and ResolveSchema, and the whole list is stored under that one key.
            string key = BuildCacheKey(this.ResolveCatalog(cat, indexList[0].GetCatalogName()), this.ResolveSchema(schema, indexList[0].GetSchemaName()), name);
            this.PutIndexes(key, indexList);
        }

        /// <summary>
        /// Empty input caches an empty array under the given names, as SetIndexes does.
        /// </summary>
        public void SetColumns(string cat, string schema, string name, EvdeFen.Sql.ColumnInfo[] columnList)
    {
            if ((columnList == null || columnList.Length == 0)) {
                string emptyKey = BuildCacheKey(this.ResolveCatalog(cat, null), this.ResolveSchema(schema, null), name);
                this.PutColumns(emptyKey, new EvdeFen.Sql.ColumnInfo[0]);
                return;
            }
            // The list is split by table when no single target is known: no name, or cat or schema
            // null while the configuration allows several of them. Each column is keyed by its own
            // catalog, schema and table, with the argument and default fallbacks, and each group
            // is stored under its key. Example: columns of tables A and B with name null give two
            // entries, one per table.
            if ((((name == null) 
                        || (cat == null 
                            && SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false)))
                        || (schema == null
                            && SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false)))) {
                RenameMap<string, ColumnList<EvdeFen.Sql.ColumnInfo>> columnTableMap = new RenameMap<string, ColumnList<EvdeFen.Sql.ColumnInfo>>();
                for (int i = 0; i < (columnList == null ? 0 : columnList.Length); i++) {
                    EvdeFen.Sql.ColumnInfo column = columnList[i];
                    string cat1 = this.ResolveCatalog(cat, column.GetCatalogName());
                    string schema1 = this.ResolveSchema(schema, column.GetSchemaName());
                    string table1 = column.GetTableName();
                    string key1 = BuildCacheKey(cat1, schema1, table1);
                    ColumnList<EvdeFen.Sql.ColumnInfo> colList;
                    if (columnTableMap.ContainsKey(key1)) {
                        colList = columnTableMap.h(key1);
                    } else {
                        colList = new ColumnList<EvdeFen.Sql.ColumnInfo>();
                        columnTableMap.X(key1, colList);
                    }
                    colList.Add(column);
                }
                PIN colKeys = columnTableMap.T();
                while (colKeys.cm()) {
                    string key1 = (string)colKeys.OZ();
                    ColumnList<EvdeFen.Sql.ColumnInfo> colList = columnTableMap.h(key1);
                    this.PutColumns(key1, colList.s());
                }
                return;
            }
            
            // A single named table: the key takes catalog and schema from the first column and
            // stores the full list under the caller's name.
            string key = BuildCacheKey(this.ResolveCatalog(cat, columnList[0].GetCatalogName()), this.ResolveSchema(schema, columnList[0].GetSchemaName()), name);
            this.PutColumns(key, columnList);
        }

        /// <summary>
        /// Keyed like SetIndexes: empty input caches an empty array, otherwise the first parameter
        /// decides catalog and schema.
        /// </summary>
        public void SetProcedureParameters(string cat, string schema, string name, EvdeFen.Sql.SpParameterInfo[] parameterList)
    {
            if ((parameterList == null || parameterList.Length == 0)) {
                string emptyKey = BuildCacheKey(this.ResolveCatalog(cat, null), this.ResolveSchema(schema, null), name);
                this.PutParameters(emptyKey, new EvdeFen.Sql.SpParameterInfo[0]);
                return;
            }

            string key = BuildCacheKey(this.ResolveCatalog(cat, parameterList[0].GetCatalogName()), this.ResolveSchema(schema, parameterList[0].GetSchemaName()), name);
            this.PutParameters(key, parameterList);
        }
        /// <summary>
        /// Catalog sets the store State, Schema a catalog's State, and Table, View and SP the
        /// matching state in each SchemaEntry; any other kind is ignored. Every level keeps Persist
        /// once set.
        /// </summary>
        public void ApplyState(CachingDataAccess.MetadataKind type, string cat, string schema, CachingDataAccess.CacheStatus expireType)
    {
            if (type == CachingDataAccess.MetadataKind.Catalog) {
                this.ApplyCatalogState(expireType);
            } else if (type == CachingDataAccess.MetadataKind.Schema) {
                this.ApplySchemaState(cat, expireType);
            } else if (type == CachingDataAccess.MetadataKind.Table) {
                this.ApplyTableState(cat, schema, expireType);
            } else if (type == CachingDataAccess.MetadataKind.View) {
                this.ApplyViewState(cat, schema, expireType);
            } else if (type == CachingDataAccess.MetadataKind.SP) {
                this.ApplyProcedureState(cat, schema, expireType);
            }
        }

        /// <summary>
        /// The lock taken is the current store object, which is what GetStoreLock returns for any
        /// arguments. Only the store's age is checked; when it is exceeded the store and all three
        /// side maps are replaced together, while locks is kept.
        /// </summary>
        public void ClearIfExpired()
    {
            lock (GetStoreLock(CachingDataAccess.MetadataKind.Catalog, null, null, null)) {
                if (store.IsExpired(expireSeconds)) {
                    store = new CacheStore();
                    indexCache = new RenameMap<string, CacheEntry>();
                    columnCache = new RenameMap<string, CacheEntry>();
                    parameterCache = new RenameMap<string, CacheEntry>();
                }
            }
        }

        /// <summary>
        /// The first ContainsKey check skips locking when the key exists; the second, inside
        /// lock(locks), stops two threads that both missed from each creating an object.
        /// NormalizeLockNames coarsens the names first, so for example every table of schema dbo in
        /// the default catalog shares one lock.
        /// </summary>
        public object GetLock(CachingDataAccess.MetadataKind type, string cat, string schema, string name)
    {
            string[] names = this.NormalizeLockNames(type, cat, schema, name);
            string key = MetadataCache.BuildCacheKey(names[0], names[1], names[2]);
            if ((!(locks.ContainsKey(key)))) {
                lock (locks) {
                    if ((!(locks.ContainsKey(key)))) {
                        locks.X(key, new object());
                    }
                }
            }
            return locks.h(key);
        }

        /// <summary>
        /// Ignores its arguments; the object returned changes whenever ClearIfExpired replaces the
        /// store.
        /// </summary>
        public object GetStoreLock(CachingDataAccess.MetadataKind type, string cat, string schema, string name)
    {
            return this.store;
        }

        /// <summary>
        /// Increase the reference counter by 1
        /// </summary>
        public void Acquire()
    {
            this.refCount++;
        }

        /// <summary>
        /// Decrease the reference counter by 1
        /// </summary>
        public void Release()
    {
            this.refCount--;
        }

        /// <summary>
        /// Return the reference counter
        /// </summary>
        public int GetRefCount()
    {
            int count = this.refCount;
            return count;
        }

        /// <summary>
        /// The copy gets a store clone, which keeps the original's creation reading, and clones of
        /// the three side maps; its refCount restarts at 1 and its lock map starts empty.
        /// </summary>
        public MetadataCache Clone()
    {
            MetadataCache pLowLevelCache = new MetadataCache(this.defaultCatalog, this.defaultSchema, this.expireSeconds);
            pLowLevelCache.store = this.store.Clone();
            pLowLevelCache.indexCache = (RenameMap<string, CacheEntry>) indexCache.Clone();
            pLowLevelCache.columnCache = (RenameMap<string, CacheEntry>) columnCache.Clone();
            pLowLevelCache.parameterCache = (RenameMap<string, CacheEntry>) parameterCache.Clone();
            return pLowLevelCache;
        }
        #endregion

        #region Private Functions
        /// <summary>
        /// Puts the array into a new CacheEntry together with an ArrayCopier.e() reading and hands
        /// it to columnCache.X under key; PutIndexes and PutParameters do the same for their own
        /// maps.
        /// </summary>
        private void PutColumns(string key, EvdeFen.Sql.ColumnInfo[] columnList)
    {
            CacheEntry pCacheEntry = new CacheEntry();
            pCacheEntry.s = columnList;
            pCacheEntry.M = ArrayCopier.e();

            this.columnCache.X(key, pCacheEntry);
        }

        private void PutIndexes(string key, EvdeFen.Sql.IndexInfo[] indexList)
    {
            CacheEntry pCacheEntry = new CacheEntry();
            pCacheEntry.s = indexList;
            pCacheEntry.M = ArrayCopier.e();

            this.indexCache.X(key, pCacheEntry);
        }

        private void PutParameters(string key, EvdeFen.Sql.SpParameterInfo[] parameterList)
    {
            CacheEntry pCacheEntry = new CacheEntry();
            pCacheEntry.s = parameterList;
            pCacheEntry.M = ArrayCopier.e();

            this.parameterCache.X(key, pCacheEntry);
        }

        /// <summary>
        /// Persist sticks: once the store State is Persist, later calls leave it there.
        /// </summary>
        private void ApplyCatalogState(CachingDataAccess.CacheStatus expireType)
    {
            if ((this.store.State != CachingDataAccess.CacheStatus.Persist)) {
                this.store.State = expireType;
            }
        }

        /// <summary>
        /// A null cat applies to every catalog; a named catalog that is not held is ignored;
        /// catalogs already at Persist keep it.
        /// </summary>
        private void ApplySchemaState(string cat, CachingDataAccess.CacheStatus expireType)
    {
            if (cat == null) {
                ColumnList<CatalogEntry> connectionEntryList = this.store.GetAllCatalogs();
                for (int i = 0; i < connectionEntryList.K(); i++) {
                    CatalogEntry connectionEntry = connectionEntryList.LN(i);
                    if ((connectionEntry.State != CachingDataAccess.CacheStatus.Persist)) {
                        connectionEntry.State = expireType;
                    }
                }
                return;
            }

            CatalogEntry entry = this.store.FindCatalog(cat);
            if ((entry != null && entry.State != CachingDataAccess.CacheStatus.Persist)) {
                entry.State = expireType;
            }
        }

        /// <summary>
        /// Catalog selection as in ApplySchemaState; the schema argument then picks one schema or,
        /// when null, all schemas inside each chosen catalog. The view and procedure variants below
        /// work the same way.
        /// </summary>
        private void ApplyTableState(string cat, string schema, CachingDataAccess.CacheStatus expireType)
    {
            if (cat == null) {
                ColumnList<CatalogEntry> connectionEntryList = this.store.GetAllCatalogs();
                for (int i = 0; i < connectionEntryList.K(); i++) {
                    CatalogEntry connectionEntry = connectionEntryList.LN(i);
                    connectionEntry.SetTableState(schema, expireType);
                }
                return;
            }

            CatalogEntry entry = this.store.FindCatalog(cat);
            if ((entry != null)) {
                entry.SetTableState(schema, expireType);
            }
        }

        private void ApplyViewState(string cat, string schema, CachingDataAccess.CacheStatus expireType)
    {
            if (cat == null) {
                ColumnList<CatalogEntry> connectionEntryList = this.store.GetAllCatalogs();
                for (int i = 0; i < connectionEntryList.K(); i++) {
                    CatalogEntry connectionEntry = connectionEntryList.LN(i);
                    connectionEntry.SetViewState(schema, expireType);
                }
                return;
            }

            CatalogEntry entry = this.store.FindCatalog(cat);
            if ((entry != null)) {
                entry.SetViewState(schema, expireType);
            }
        }

        private void ApplyProcedureState(string cat, string schema, CachingDataAccess.CacheStatus expireType)
    {
            if (cat == null) {
                ColumnList<CatalogEntry> connectionEntryList = this.store.GetAllCatalogs();
                for (int i = 0; i < connectionEntryList.K(); i++) {
                    CatalogEntry connectionEntry = connectionEntryList.LN(i);
                    connectionEntry.SetProcedureState(schema, expireType);
                }
                return;
            }

            CatalogEntry entry = this.store.FindCatalog(cat);
            if ((entry != null)) {
                entry.SetProcedureState(schema, expireType);
            }
        }

        /// <summary>
        /// Order of preference: the catalog recorded in the metadata object, then the caller's cat,
        /// then defaultCatalog, each step taken when ExpressionUtil.qV holds for the previous
        /// choice. Example: a metadata catalog sales wins over cat hr.
        /// </summary>
        private string ResolveCatalog(string cat, string catInMeta)
    {
            string ret = catInMeta;
            if ((ExpressionUtil.qV(catInMeta))) {
                ret = cat;
            }
            if ((ExpressionUtil.qV(ret))) {
                ret = this.defaultCatalog;
            }
            return ret;
        }

        /// <summary>
        /// Same three-step preference for schemas, ending at defaultSchema.
        /// </summary>
        private string ResolveSchema(string schema, string schemaInMeta)
    {
            string ret = schemaInMeta;
            if ((ExpressionUtil.qV(schemaInMeta))) {
                ret = schema;
            }
            if ((ExpressionUtil.qV(ret))) {
                ret = defaultSchema;
            }
            return ret;
        }

        /// <summary>
        /// Coarsens names to the level a lock covers: Catalog drops all names so every catalog
        /// request shares one key, Schema keeps only the catalog, and Table, View and SP keep
        /// catalog and schema, so locks are per schema rather than per object. Other kinds keep the
        /// name too, with cat and schema defaulted.
        /// </summary>
        private string[] NormalizeLockNames(CachingDataAccess.MetadataKind type, string cat, string schema, string name)
    {
            switch (type) {
                case CachingDataAccess.MetadataKind.Catalog:
                    name = null;
                    schema = null;
                    cat = null;
                    break;
                case CachingDataAccess.MetadataKind.Schema:
                    cat = (cat != null) ? cat : this.defaultCatalog;
                    name = null;
                    schema = null;
                    break;
                case CachingDataAccess.MetadataKind.Table:
                case CachingDataAccess.MetadataKind.View:
                case CachingDataAccess.MetadataKind.SP:
                    cat = (cat != null) ? cat : this.defaultCatalog;
                    schema = (schema != null) ? schema : defaultSchema;
                    name = null;
                    break;
                default:
                    cat = (cat != null) ? cat : this.defaultCatalog;
                    schema = (schema != null) ? schema : defaultSchema;
                    break;
            }
            return new string[] { cat, schema, name };
        }
        #endregion
    }
}
