/*
 * Holds one schema's SchemaInfo plus separate maps of tables, views and procedures keyed by
 * upper-cased names, each map with its own cache state. AddObject and GetObjects pick the map and
 * state for a kind and share PutEntry and GetEntries. SetState changes a kind's state unless it is
 * already Persist. Kinds other than Table, View and SP are ignored on write and answered with null
 * on read.
 */
using EvdeFen.Sql;

namespace Licensing {
  internal sealed class SchemaEntry {

    #region Member variables
    /// <summary>
    /// Each starts Normal; Persist lets GetEntries list a whole map or return an empty list.
    /// </summary>
    private CachingDataAccess.CacheStatus tableState, viewState, procedureState;
    private EvdeFen.Sql.SchemaInfo schemaInfo;
    private OrderedMap tables, views, procedures;
    #endregion

    #region Constructors
    internal SchemaEntry(EvdeFen.Sql.SchemaInfo sch)
    {
      this.schemaInfo = sch;
      this.tableState = CachingDataAccess.CacheStatus.Normal;
      this.viewState = CachingDataAccess.CacheStatus.Normal;
      this.procedureState = CachingDataAccess.CacheStatus.Normal;
      this.tables = new OrderedMap();
      this.views = new OrderedMap();
      this.procedures = new OrderedMap();
    }
    #endregion

    #region Static Functions
    /// <summary>
    /// Keys are normalized, so t1 and T1 address the same slot; an existing key goes through Remove
    /// before the new value is put in.
    /// </summary>
    private static void PutEntry(string key, object value, OrderedMap settings)
    {
      string key1 = MetadataCache.NormalizeKey(key);
      if ((settings.ContainsKey(key1))) {
        settings.Remove(key1);
        settings.q((key1), value);
      }
      else {
        settings.q((key1), value);

      }
    }

    /// <summary>
    /// A null key collects every value, but that listing is returned only under Persist; a named
    /// lookup works in any state when the name is present. Example: tableState Normal with t1
    /// stored as T1 gives that one table for key t1, null for key null, and null for a missing t2,
    /// which under Persist would be an empty list instead.
    /// </summary>
    private static ColumnList<object> GetEntries(CachingDataAccess.CacheStatus typeExpired, string key, OrderedMap settings)
    {
      ColumnList<object> entryList = new ColumnList<object>();
      if ((key == null)) {
        PIN it = settings.o();
        while ((it.cm())) {
          entryList.Add(settings.q((it.OZ())));
        }
      }
      else {
        string hashKey = MetadataCache.NormalizeKey(key);
        if ((settings.ContainsKey(hashKey))) {
          entryList.Add(settings.q((hashKey)));
        }
      }

      if ((key == null && typeExpired != CachingDataAccess.CacheStatus.Persist)) {
        return null;
      }
      if ((entryList.K() == 0 && typeExpired != CachingDataAccess.CacheStatus.Persist)) {
        return null;
      }
      return entryList;
    }
    #endregion

    #region Instance Functions
    public EvdeFen.Sql.SchemaInfo GetSchemaInfo()
    {
      return this.schemaInfo;
    }

    /// <summary>
    /// Catalog and Schema kinds are ignored here; their states live in CacheStore and CatalogEntry.
    /// </summary>
    public void SetState(CachingDataAccess.MetadataKind type, CachingDataAccess.CacheStatus expireType)
    {
      if ((type == CachingDataAccess.MetadataKind.Table)) {
        if ((this.tableState != CachingDataAccess.CacheStatus.Persist)) {
          this.tableState = expireType;
        }
      }
      else if ((type == CachingDataAccess.MetadataKind.View)) {
        if ((this.viewState != CachingDataAccess.CacheStatus.Persist)) {
          this.viewState = expireType;
        }
      }
      else if ((type == CachingDataAccess.MetadataKind.SP)) {
        if ((this.procedureState != CachingDataAccess.CacheStatus.Persist)) {
          this.procedureState = expireType;
        }
      }
    }

    public void AddObject(CachingDataAccess.MetadataKind type, string key, object value)
    {
      if ((type == CachingDataAccess.MetadataKind.Table)) {
        PutEntry(key, value, this.tables);
      }
      else if ((type == CachingDataAccess.MetadataKind.View)) {
        PutEntry(key, value, this.views);
      }
      else if ((type == CachingDataAccess.MetadataKind.SP)) {
        PutEntry(key, value, this.procedures);
      }
    }

    public ColumnList<object> GetObjects(CachingDataAccess.MetadataKind type, string key)
    {
      if ((type == CachingDataAccess.MetadataKind.Table)) {
        return GetEntries(this.tableState, key, this.tables);
      }
      else if ((type == CachingDataAccess.MetadataKind.View)) {
        return GetEntries(this.viewState, key, this.views);
      }
      else if ((type == CachingDataAccess.MetadataKind.SP)) {
        return GetEntries(this.procedureState, key, this.procedures);
      }
      return null;
    }
    #endregion
  }
}
