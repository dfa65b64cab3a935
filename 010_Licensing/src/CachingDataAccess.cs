/*
 * Wraps another data-access layer. Catalog, schema, table, view, procedure, column, index and
 * parameter metadata are served from a cache entry that is shared by every instance whose
 * connection yields the same key, and every other call passes straight to the next layer. The
 * constructor reads per-kind switches, the expiry period and the key from the connection, and
 * takes a reference on an entry that already exists. On a miss, each metadata getter takes a
 * per-request lock, checks again, calls the next layer, and stores the results and their
 * completeness status under a separate store lock. RekeyCache moves this instance to a new entry
 * when its key changes, and InvalidateEntry drops its reference.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Licensing {
internal partial class CachingDataAccess : EvdeFen.Sql.IDataAccess {
    /// <summary>
    /// When true, each call that falls through to the next layer writes its method name and
    /// arguments to standard output.
    /// </summary>
    private static bool debugLogging = false;
    /// <summary>
    /// Expiry period given to newly created entries: the schemacacheduration property, or 3600 when
    /// that property is empty.
    /// </summary>
    private int cacheDuration;
    /// <summary>
    /// The layer that actually answers requests. When it is null, metadata getters return empty
    /// arrays, value getters return 0, false or null, and void calls do nothing.
    /// </summary>
    private EvdeFen.Sql.IDataAccess next;
    /// <summary>
    /// Per-kind switches fixed at construction and read by each metadata getter to choose between
    /// the cache and a direct call.
    /// </summary>
    private CacheSettings settings;
    /// <summary>
    /// Key into the shared map, built from the connection and upper-cased, so connections that
    /// differ only in letter case share one entry.
    /// </summary>
    protected internal String CacheKey;
    protected internal HiveConnection Connection;
    /// <summary>
    /// Process-wide map from key to entry, shared by all instances; it is also the lock object for
    /// creating, rekeying and releasing entries.
    /// </summary>
    private static RenameMap<String,MetadataCache> caches = new RenameMap<String,MetadataCache>();
    /// <summary>
    /// Connection must be assigned first, because the settings, duration and key are all computed
    /// from it. Only an entry that already exists is acquired here; a missing one is created later
    /// by GetCacheEntry.
    /// </summary>
    public CachingDataAccess(EvdeFen.Sql.IDataConnection connection, EvdeFen.Sql.IDataAccess nextAccess) {
	this.next = nextAccess;
	this.Connection = (HiveConnection)connection;
	this.settings = LoadSettings(Connection);
	this.cacheDuration = GetCacheDuration(3600);
	this.CacheKey = ComputeCacheKey();
	lock (caches) {
	    if (caches.ContainsKey(this.CacheKey)) {
		MetadataCache entry = caches.Get(this.CacheKey);
		entry.Acquire();
	    }
	}
    }
    /// <summary>
    /// Swaps in a new empty map instead of clearing the old one, so entries already fetched by
    /// running calls stay usable by them, while every later lookup from any instance starts empty.
    /// </summary>
    public static void ResetSharedCache() {
	lock (caches) {
	    caches = new RenameMap<String,MetadataCache>();
	}
    }
    /// <summary>
    /// Returns the shared entry for this connection. On first use it creates one with the
    /// connection's current catalog and schema names and the configured duration. The unlocked read
    /// is a fast path; the lookup is repeated under the lock so that two threads missing at once
    /// still end up with a single entry.
    /// </summary>
    internal MetadataCache GetCacheEntry() {
	String key = GetCacheKeyValue();
	MetadataCache entry = caches.Get(key);
	if (!((Object)entry is null)) {
	    return entry;
	}
	lock (caches) {
	    if (caches.ContainsKey(key)) {
		entry = caches.Get(key);
	    } else {
		entry = new MetadataCache(Connection.GetCatalogName(), Connection.GetSchemaName(), cacheDuration);
		caches.Put(key, entry);
	    }
	}
	return entry;
    }
    /// <summary>
    /// The connection property is checked first, and the configuration value (default true) serves
    /// only as its fallback. Catalogs share the schema switch, Views share the table switch, and
    /// any other kind yields false.
    /// </summary>
    private static bool IsCacheEnabled(MetadataKind kind, HiveConnection connection) {
	bool enabled;
	switch (kind) {
	    case MetadataKind.Catalogs:
	    case MetadataKind.Schemas:
		enabled = connection.GetBooleanProperty("cachemetadataschema", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataSchemas, true));
		break;
	    case MetadataKind.Tables:
	    case MetadataKind.Views:
		enabled = connection.GetBooleanProperty("cachemetadatatable", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataTables, true));
		break;
	    case MetadataKind.Columns:
		enabled = connection.GetBooleanProperty("cachemetadatatablecolumns", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataTableColumns, true));
		break;
	    case MetadataKind.Procedures:
		enabled = connection.GetBooleanProperty("cachemetadataprocedures", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataProcedures, true));
		break;
	    case MetadataKind.Parameters:
		enabled = connection.GetBooleanProperty("cachemetadataprocedureparameters", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataProcedureParameters, true));
		break;
	    case MetadataKind.Indexes:
		enabled = connection.GetBooleanProperty("cachemetadataindex", SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.CacheMetadataIndex, true));
		break;
	    default:
		enabled = false;
		break;
	}
	return enabled;
    }
    public EvdeFen.Sql.DbOption GetDbOption() {
	EvdeFen.Sql.DbOption option = Connection.GetDbOptions();
	return option;
    }
    public EvdeFen.Sql.IDataAccess GetNext() {
	EvdeFen.Sql.IDataAccess access = next;
	return access;
    }
    public int GetIsolationLevel() {
	int level;
	if ((!((Object)next is null))) {
	    level = next.GetIsolationLevel();
	} else {
	    level = 0;
	}
	return level;
    }
    public bool GetAutoCommit() {
	bool autoCommit;
	if ((!((Object)next is null))) {
	    autoCommit = next.GetAutoCommit();
	} else {
	    autoCommit = false;
	}
	return autoCommit;
    }
    /// <summary>
    /// The first cache read is unlocked. On a null result the per-request lock is taken and the
    /// cache is read again, so concurrent callers trigger one call to the next layer and the rest
    /// receive the stored list.
    /// </summary>
    public String[] GetCatalogs() {
	if ((Object)next is null) {
	    return new string[0];
	}
	String[] catalogs;
	if (settings.CatalogsCached) {
	    MetadataCache cache = GetCacheEntry();
	    // Called before every read so that an expired entry is emptied before it is consulted.
	    cache.ClearIfExpired();
	    catalogs = cache.GetCatalogNames();
	    if ((!((Object)catalogs is null))) {
		return catalogs;
	    }
	    lock (cache.GetLock(MetadataKind.Catalogs, null, null, null)) {
		catalogs = cache.GetCatalogNames();
		if ((!((Object)catalogs is null))) {
		    return catalogs;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine("MetadataQuery: calling next getCatalogs");
		}
		catalogs = next.GetCatalogs();
		// The add and the status update run together under the store lock, so other writers using
		// that lock never see one without the other.
		lock (cache.GetStoreLock(MetadataKind.Catalogs, null, null, null)) {
		    cache.AddCatalogs(catalogs);
		    // Complete records that the whole catalog list is now held.
		    cache.ApplyState(MetadataKind.Catalogs, null, null, CacheStatus.Complete);
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine("MetadataQuery: calling next getCatalogs");
	    }
	    catalogs = next.GetCatalogs();
	}
	return catalogs;
    }
    /// <summary>
    /// Follows the same double-checked pattern as GetCatalogs, keyed by catalog.
    /// </summary>
    public EvdeFen.Sql.SchemaInfo[] GetSchemas(String catalog) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.SchemaInfo[0];
	}
	EvdeFen.Sql.SchemaInfo[] schemas;
	if (settings.SchemasCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    schemas = cache.GetSchemas(catalog);
	    if ((!((Object)schemas is null))) {
		return schemas;
	    }
	    lock (cache.GetLock(MetadataKind.Schemas, catalog, null, null)) {
		schemas = cache.GetSchemas(catalog);
		if ((!((Object)schemas is null))) {
		    return schemas;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getSchemas({0})", new String[] { catalog} ));
		}
		schemas = next.GetSchemas(catalog);
		lock (cache.GetStoreLock(MetadataKind.Schemas, catalog, null, null)) {
		    // An empty result adds no schemas and leaves the catalog status untouched, but the
		    // schema status below is still set, so the lookup for this catalog is recorded.
		    if (schemas.Length > 0) {
			bool multipleCatalogs = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
			cache.AddSchemas(catalog, schemas);
			// Example: for catalog sales on a source that supports multiple catalogs, the status
			// is Partial, since only one catalog's schemas were fetched. A null catalog, or a
			// source without multiple catalogs, gives Complete.
			cache.ApplyState(MetadataKind.Catalogs, null, null, ((!((object)catalog is null)) && multipleCatalogs) ? (CacheStatus.Partial) : (CacheStatus.Complete));
		    }
		    cache.ApplyState(MetadataKind.Schemas, catalog, null, CacheStatus.Complete);
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getSchemas({0})", new String[] { catalog} ));
	    }
	    schemas = next.GetSchemas(catalog);
	}
	return schemas;
    }
    public EvdeFen.Sql.TableInfo[] GetTables(String catalog, String schema, String table) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.TableInfo[0];
	}
	EvdeFen.Sql.TableInfo[] tables;
	if (settings.TablesCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    // Read through the entry's GetViews accessor, the counterpart of the AddViews call used
	    // below to store table results.
	    tables = cache.GetViews(catalog, schema, table);
	    if ((!((Object)tables is null))) {
		return tables;
	    }
	    lock (cache.GetLock(MetadataKind.Tables, catalog, schema, table)) {
		tables = cache.GetViews(catalog, schema, table);
		if ((!((Object)tables is null))) {
		    return tables;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", new String[] { catalog, schema, table} ));
		}
		tables = next.GetTables(catalog, schema, table);
		lock (cache.GetStoreLock(MetadataKind.Tables, catalog, schema, table)) {
		    // Only a non-empty result updates the catalog and schema levels.
		    if (tables.Length > 0) {
			cache.AddViews(catalog, schema, tables);
			// When the QueryFullMetadata option array contains Tables, the listing is treated as
			// covering every catalog and schema, so both are marked Complete for all. Otherwise
			// each level is Partial only if the source supports several of it.
			if (ExpressionUtil.IndexOf((String[])Connection.GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Tables") > -1) {
			    cache.ApplyState(MetadataKind.Catalogs, null, null, CacheStatus.Complete);
			    cache.ApplyState(MetadataKind.Schemas, null, null, CacheStatus.Complete);
			} else {
			    bool multipleCatalogs = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleCatalogs, false);
			    bool multipleSchemas = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.SupportsMultipleSchemas, false);
			    cache.ApplyState(MetadataKind.Catalogs, null, null, (multipleCatalogs ? CacheStatus.Partial : CacheStatus.Complete));
			    cache.ApplyState(MetadataKind.Schemas, catalog, null, (multipleSchemas ? CacheStatus.Partial : CacheStatus.Complete));
			}
		    }
		    // A non-null table name narrows the request, so the scope is stored as Partial; a null
		    // name fetched every table in the catalog and schema and marks it Complete.
		    cache.ApplyState(MetadataKind.Tables, catalog, schema, (!((Object)table is null)) ? (CacheStatus.Partial) : (CacheStatus.Complete));
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getTables({0}, {1}, {2})", new String[] { catalog, schema, table} ));
	    }
	    tables = next.GetTables(catalog, schema, table);
	}
	return tables;
    }
    public EvdeFen.Sql.TableInfo[] GetViews(String catalog, String schema, String view) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.TableInfo[0];
	}
	EvdeFen.Sql.TableInfo[] views;
	if (settings.ViewsCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    // Read through the entry's GetTables accessor, the counterpart of the AddTables call used
	    // below to store view results.
	    views = cache.GetTables(catalog, schema, view);
	    if ((!((Object)views is null))) {
		return views;
	    }
	    lock (cache.GetLock(MetadataKind.Views, catalog, schema, view)) {
		views = cache.GetTables(catalog, schema, view);
		if ((!((Object)views is null))) {
		    return views;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getViews({0}, {1}, {2})", new String[] { catalog, schema, view} ));
		}
		views = next.GetViews(catalog, schema, view);
		lock (cache.GetStoreLock(MetadataKind.Views, catalog, schema, view)) {
		    if (views.Length > 0) {
			cache.AddTables(catalog, schema, views);
			// Unlike GetTables, there is no else branch here: without Views in QueryFullMetadata,
			// the catalog and schema status stay as they were.
			if (ExpressionUtil.IndexOf((String[])Connection.GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Views") > -1) {
			    cache.ApplyState(MetadataKind.Catalogs, null, null, CacheStatus.Complete);
			    cache.ApplyState(MetadataKind.Schemas, null, null, CacheStatus.Complete);
			}
		    }
		    // Same rule as for tables: a named view gives Partial and a null name gives Complete.
		    cache.ApplyState(MetadataKind.Views, catalog, schema, (!((Object)view is null)) ? (CacheStatus.Partial) : (CacheStatus.Complete));
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getViews({0}, {1}, {2})", new String[] { catalog, schema, view} ));
	    }
	    views = next.GetViews(catalog, schema, view);
	}
	return views;
    }
    public EvdeFen.Sql.SpInfo[] GetProcedures(String catalog, String schema, String procedure) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.SpInfo[0];
	}
	EvdeFen.Sql.SpInfo[] procedures;
	if (settings.ProceduresCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    procedures = cache.GetProcedures(catalog, schema, procedure);
	    if ((!((Object)procedures is null))) {
		return procedures;
	    }
	    lock (cache.GetLock(MetadataKind.Procedures, catalog, schema, procedure)) {
		procedures = cache.GetProcedures(catalog, schema, procedure);
		if ((!((Object)procedures is null))) {
		    return procedures;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getProcedures({0}, {1}, {2})", new String[] { catalog, schema, procedure} ));
		}
		procedures = next.GetProcedures(catalog, schema, procedure);
		lock (cache.GetStoreLock(MetadataKind.Procedures, catalog, schema, procedure)) {
		    // Unlike tables and views, the result is stored even when empty, and only the
		    // procedure status is updated.
		    cache.AddProcedures(catalog, schema, procedures);
		    cache.ApplyState(MetadataKind.Procedures, catalog, schema, (!((Object)procedure is null)) ? (CacheStatus.Partial) : (CacheStatus.Complete));
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getProcedures({0}, {1}, {2})", new String[] { catalog, schema, procedure} ));
	    }
	    procedures = next.GetProcedures(catalog, schema, procedure);
	}
	return procedures;
    }
    public EvdeFen.Sql.ColumnInfo[] GetColumns(String catalog, String schema, String table) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.ColumnInfo[0];
	}
	EvdeFen.Sql.ColumnInfo[] columns;
	if (settings.ColumnsCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    columns = cache.GetColumns(catalog, schema, table);
	    if ((!((Object)columns is null))) {
		return columns;
	    }
	    lock (cache.GetLock(MetadataKind.Columns, catalog, schema, table)) {
		columns = cache.GetColumns(catalog, schema, table);
		if ((!((Object)columns is null))) {
		    return columns;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getColumns({0}, {1}, {2})", new String[] { catalog, schema, table} ));
		}
		columns = next.GetColumns(catalog, schema, table);
		// Read outside the store lock. When it is set, the next layer's result may include columns
		// of several tables; these are split and cached per table, then filtered back down to the
		// request.
		bool extraColumns = SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.AllowListExtraColumns, false);
		lock (cache.GetStoreLock(MetadataKind.Columns, catalog, schema, table)) {
		    if (extraColumns) {
			columns = MergeExtraColumns(columns, cache, catalog, schema, table);
		    } else {
			// Without extra-column listing, the whole result is stored under the requested
			// catalog, schema and table.
			cache.SetColumns(catalog, schema, table, columns);
		    }
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getColumns({0}, {1}, {2})", new String[] { catalog, schema, table} ));
	    }
	    columns = next.GetColumns(catalog, schema, table);
	    if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(EvdeFen.Sql.DbOptions.AllowListExtraColumns, false)) {
		// With caching off the same grouping and filtering still run, but a null cache means
		// nothing is stored.
		columns = MergeExtraColumns(columns, null, catalog, schema, table);
	    }
	}
	return columns;
    }
    public EvdeFen.Sql.IndexInfo[] GetIndexes(String catalog, String schema, String table) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.IndexInfo[0];
	}
	EvdeFen.Sql.IndexInfo[] indexes;
	if (settings.IndexesCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    indexes = cache.GetIndexes(catalog, schema, table);
	    if ((!((Object)indexes is null))) {
		return indexes;
	    }
	    lock (cache.GetLock(MetadataKind.Indexes, catalog, schema, table)) {
		indexes = cache.GetIndexes(catalog, schema, table);
		if ((!((Object)indexes is null))) {
		    return indexes;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getIndexes({0}, {1}, {2})", new String[] { catalog, schema, table} ));
		}
		indexes = next.GetIndexes(catalog, schema, table);
		lock (cache.GetStoreLock(MetadataKind.Indexes, catalog, schema, table)) {
		    // The result is stored as returned, empty or not, under the requested catalog, schema
		    // and table.
		    cache.SetIndexes(catalog, schema, table, indexes);
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getIndexes({0}, {1}, {2})", new String[] { catalog, schema, table} ));
	    }
	    indexes = next.GetIndexes(catalog, schema, table);
	}
	return indexes;
    }
    public EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(String catalog, String schema, String procedure) {
	if ((Object)next is null) {
	    return new EvdeFen.Sql.SpParameterInfo[0];
	}
	EvdeFen.Sql.SpParameterInfo[] parameters;
	if (settings.ProcedureParametersCached) {
	    MetadataCache cache = GetCacheEntry();
	    cache.ClearIfExpired();
	    parameters = cache.GetProcedureParameters(catalog, schema, procedure);
	    if ((!((Object)parameters is null))) {
		return parameters;
	    }
	    lock (cache.GetLock(MetadataKind.Parameters, catalog, schema, procedure)) {
		parameters = cache.GetProcedureParameters(catalog, schema, procedure);
		if ((!((Object)parameters is null))) {
		    return parameters;
		}
		if (debugLogging) {
		    System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getProcedureParameters({0}, {1}, {2})", new String[] { catalog, schema, procedure} ));
		}
		parameters = next.GetProcedureParameters(catalog, schema, procedure);
		lock (cache.GetStoreLock(MetadataKind.Parameters, catalog, schema, procedure)) {
		    // Stored as returned under the requested catalog, schema and procedure, with no
		    // separate status update.
		    cache.SetProcedureParameters(catalog, schema, procedure, parameters);
		}
	    }
	} else {
	    if (debugLogging) {
		System.Console.Out.WriteLine(ExpressionUtil.Format("MetadataQuery: calling next getProcedureParameters({0}, {1}, {2})", new String[] { catalog, schema, procedure} ));
	    }
	    parameters = next.GetProcedureParameters(catalog, schema, procedure);
	}
	return parameters;
    }
    /// <summary>
    /// Queries are not cached; they go straight to the next layer, and without one the result is
    /// null.
    /// </summary>
    public EvdeFen.Sql.IResultSet PrepareQuery(EvdeFen.Sql.SQLQuery query) {
	EvdeFen.Sql.IResultSet result;
	if ((!((Object)next is null))) {
	    return next.PrepareQuery(query);
	}
	result = null;
	return result;
    }
    public EvdeFen.Sql.IResultSet ExecuteQuery(EvdeFen.Sql.SQLQuery query, EvdeFen.Sql.QueryParameterCollection parameters, int maxRows) {
	EvdeFen.Sql.IResultSet result;
	if ((!((Object)next is null))) {
	    return next.ExecuteQuery(query, parameters, maxRows);
	}
	result = null;
	return result;
    }
    public void TestConnection() {
	if ((!((Object)next is null))) {
	    next.TestConnection();
	}
    }
    public void Connect() {
	if ((!((Object)next is null))) {
	    next.Connect();
	}
    }
    public void Disconnect() {
	if ((!((Object)next is null))) {
	    next.Disconnect();
	}
    }
    public void Reset() {
	if ((!((Object)next is null))) {
	    next.Reset();
	}
    }
    public void SetAutoCommit(bool autoCommit) {
	if ((!((Object)next is null))) {
	    next.SetAutoCommit(autoCommit);
	}
    }
    public void BeginTransaction() {
	if ((!((Object)next is null))) {
	    next.BeginTransaction();
	}
    }
    public void CommitTransaction() {
	if ((!((Object)next is null))) {
	    next.CommitTransaction();
	}
    }
    public void RollbackTransaction() {
	if ((!((Object)next is null))) {
	    next.RollbackTransaction();
	}
    }
    public void SetIsolationLevel(int level) {
	if ((!((Object)next is null))) {
	    next.SetIsolationLevel(level);
	}
    }
    /// <summary>
    /// Recomputes the key after connection properties may have changed. Nothing happens when the
    /// key is unchanged or the old key has no entry. If other instances still hold the old entry,
    /// this one releases it and then either acquires the entry already under the new key or stores
    /// a clone of the old one there. A sole holder's entry is removed and put back under the new
    /// key with its contents intact.
    /// </summary>
    public void RekeyCache() {
	lock (caches) {
	    String newKey = ComputeCacheKey();
	    if ((!CacheKey.Equals(newKey) && caches.ContainsKey(this.CacheKey))) {
		MetadataCache entry = caches.Get(this.CacheKey);
		if ((entry.GetRefCount() > 1)) {
		    entry.Release();
		    if (caches.ContainsKey(newKey)) {
			caches.Get(newKey).Acquire();
		    } else {
			caches.Put(newKey, entry.Clone());
		    }
		} else {
		    caches.Remove(CacheKey);
		    caches.Put(newKey, entry);
		}
		// CacheKey changes only inside this branch, so an instance whose old key had no entry
		// keeps that key, and GetCacheEntry will create the entry under it.
		CacheKey = newKey;
	    }
	}
    }
    /// <summary>
    /// Releases this instance's reference. The entry stays in the map, and nothing happens when the
    /// key has no entry.
    /// </summary>
    public void InvalidateEntry() {
	lock (caches) {
	    if (caches.ContainsKey(this.CacheKey)) {
		MetadataCache entry = caches.Get(this.CacheKey);
		entry.Release();
	    }
	}
    }
    /// <summary>
    /// Groups the columns by catalog, schema and table, and caches each group under its own table
    /// when a cache is given. It returns only the groups whose names match the requested filters
    /// case-insensitively; a null or empty filter matches anything. Example: a request for table
    /// ORDERS that returns columns of ORDERS and ORDER_LINES caches both groups but returns only
    /// the ORDERS columns.
    /// </summary>
    private EvdeFen.Sql.ColumnInfo[] MergeExtraColumns(EvdeFen.Sql.ColumnInfo[] columns, MetadataCache cache, String catalog, String schema, String table) {
	ColumnList<EvdeFen.Sql.ColumnInfo> result = new ColumnList<EvdeFen.Sql.ColumnInfo>();
	SortedColumnGroups<String,ColumnList<EvdeFen.Sql.ColumnInfo>> groups = GroupByTable(columns);
	foreach (String key in groups.Keys) {
	    ColumnList<EvdeFen.Sql.ColumnInfo> group = groups.Get(key);
	    // All columns in a group share one key, so the first column supplies the names used for
	    // storing and matching.
	    EvdeFen.Sql.ColumnInfo first = group.Get(0);
	    if ((!((Object)cache is null))) {
		cache.SetColumns(first.GetCatalogName(), first.GetSchemaName(), first.GetTableName(), group.ToArray(typeof(EvdeFen.Sql.ColumnInfo)));
	    }
	    if ((ExpressionUtil.IsNullOrEmpty(catalog) || ExpressionUtil.EqualsIgnoreCase(first.GetCatalogName(), catalog))
		&& (ExpressionUtil.IsNullOrEmpty(schema) || ExpressionUtil.EqualsIgnoreCase(first.GetSchemaName(), schema))
		&& (ExpressionUtil.IsNullOrEmpty(table) || ExpressionUtil.EqualsIgnoreCase(first.GetTableName(), table))) {
		result.AddAll((System.Collections.Generic.ICollection<EvdeFen.Sql.ColumnInfo>)group);
	    }
	}
	EvdeFen.Sql.ColumnInfo[] merged = result.ToArray(typeof(EvdeFen.Sql.ColumnInfo));
	return merged;
    }
    /// <summary>
    /// Starts from the connection string and appends ";name=hash" for each property whose value is
    /// not a string, skipping names that start with _persist_. Example: a property timeout holding
    /// the int 30 appends ";timeout=30", because an int's hash code is its value. Upper-casing the
    /// result makes keys compare without regard to letter case.
    /// </summary>
    private String ComputeCacheKey() {
	String key = Connection.BuildConnectionString(true);
	using (NameEnumerator<string> names = Connection.ListConnectionPropertyNames().Enumerate()) {
	    while (names.MoveNext()) {
		String name = names.Current;
		if (name.StartsWith("_persist_")) {
		    continue;
		}
		object value = Connection.GetConnectionPropertyValue(name);
		if ((!(value is String))) {
		    key = key + ";" + name + "=" + value.GetHashCode();
		}
	    }
	}
	String upperKey = key.ToUpper();
	return upperKey;
    }
    /// <summary>
    /// Parses the schemacacheduration property. When the property is null or empty, or parsing
    /// throws LogException, it falls back to defaultDuration, and in the exception case a message
    /// is also logged.
    /// </summary>
    private int GetCacheDuration(int defaultDuration) {
	String value = Connection.GetConnectionProperty("schemacacheduration");
	int duration = defaultDuration;
	if ((!ExpressionUtil.IsNullOrEmpty(value))) {
	    try {
		duration = ExpressionUtil.ParseInt(value, defaultDuration);
	    } catch (LogException) {
		Connection.LogMessage("The QueryCache property requires a numeric value.", 3);
		duration = defaultDuration;
	    }
	}
	return duration;
    }
    /// <summary>
    /// Catalogs take the Schemas switch and Views take the Tables switch, so each of those pairs is
    /// always on or off together.
    /// </summary>
    private CacheSettings LoadSettings(HiveConnection connection) {
	CacheSettings result = new CacheSettings();
	result.CatalogsCached = result.SchemasCached = IsCacheEnabled(MetadataKind.Schemas, connection);
	result.ViewsCached = result.TablesCached = IsCacheEnabled(MetadataKind.Tables, connection);
	result.ColumnsCached = IsCacheEnabled(MetadataKind.Columns, connection);
	result.ProceduresCached = IsCacheEnabled(MetadataKind.Procedures, connection);
	result.ProcedureParametersCached = IsCacheEnabled(MetadataKind.Parameters, connection);
	result.IndexesCached = IsCacheEnabled(MetadataKind.Indexes, connection);
	return result;
    }
    /// <summary>
    /// Rebuilds the key lazily when CacheKey is null or empty, so a cleared key is recomputed on
    /// next use.
    /// </summary>
    private String GetCacheKeyValue() {
	if ((ExpressionUtil.IsNullOrEmpty(CacheKey))) {
	    CacheKey = ComputeCacheKey();
	}
	String key = CacheKey;
	return key;
    }
    /// <summary>
    /// Group keys come from MetadataCache.BuildCacheKey over catalog, schema and table, and are
    /// compared with the current culture ignoring case, so names that differ only in case fall into
    /// one group.
    /// </summary>
    private SortedColumnGroups<String,ColumnList<EvdeFen.Sql.ColumnInfo>> GroupByTable(EvdeFen.Sql.ColumnInfo[] columns) {
	SortedColumnGroups<String,ColumnList<EvdeFen.Sql.ColumnInfo>> groups = new SortedColumnGroups<String,ColumnList<EvdeFen.Sql.ColumnInfo>>((System.Collections.Generic.IComparer<string>)System.StringComparer.CurrentCultureIgnoreCase);
	foreach (EvdeFen.Sql.ColumnInfo column in columns) {
	    String key = MetadataCache.BuildCacheKey(column.GetCatalogName(), column.GetSchemaName(), column.GetTableName());
	    if (groups.ContainsKey(key)) {
		groups.Get(key).Add(column);
	    } else {
		ColumnList<EvdeFen.Sql.ColumnInfo> group = new ColumnList<EvdeFen.Sql.ColumnInfo>();
		group.Add(column);
		groups.Put(key, group);
	    }
	}
	return groups;
    }
    /// <summary>
    /// Flags filled once by LoadSettings. Each flag decides whether its getter uses the cache or
    /// always calls the next layer.
    /// </summary>
    internal sealed class CacheSettings {
	public bool CatalogsCached;
	public bool SchemasCached;
	public bool TablesCached;
	public bool ViewsCached;
	public bool ProceduresCached;
	public bool ColumnsCached;
	public bool IndexesCached;
	public bool ProcedureParametersCached;
    }
}
}
