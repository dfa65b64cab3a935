/*
 * Holds the top level of a metadata cache: a map from upper-cased catalog names to CatalogEntry
 * objects, each of which holds schemas and then tables, views and procedures. Writes go through
 * AddCatalogs and AddObject, which create catalog entries on demand. Reads go through GetObjects,
 * which fans out to one or all catalogs and merges what each CatalogEntry returns. State gates the
 * catalog-wide listings. The reading taken in the constructor drives IsExpired, and Clone carries
 * it over so a copy ages with its original.
 */
using EvdeFen.Sql;

namespace Licensing {
  internal sealed class CacheStore {

    #region Members

    /// <summary>
    /// Reading of ArrayCopier.e() taken at construction and copied by Clone; IsExpired measures
    /// against it, and a negative value turns expiry off.
    /// </summary>
    private long created;
    private RenameMap<string, CatalogEntry> entries;
    /// <summary>
    /// Only Persist lets GetObjects answer requests with a null cat;
    /// MetadataCache.ApplyCatalogState is what changes it.
    /// </summary>
    public CachingDataAccess.CacheStatus State;

    #endregion

    #region Constructors

    public CacheStore() {

      this.created = ArrayCopier.e();
      this.State = CachingDataAccess.CacheStatus.Normal;
      this.entries = new RenameMap<string, CatalogEntry>();
    }

    #endregion

    #region Instance Functions

    /// <summary>
    /// Keys are upper-cased through MetadataCache.NormalizeKey while each CatalogEntry keeps the
    /// name as given, so db and DB share one slot and a null name shares the slot of an empty one.
    /// </summary>
    public void AddCatalogs(string[] catalogs) {
      for (int i = 0; i < catalogs.Length; i++) {
        string tCat = MetadataCache.NormalizeKey(catalogs[i]);
        if (!(this.entries.ContainsKey(tCat))) {
          this.entries.X(tCat, new CatalogEntry((catalogs[i])));
        }
        else {
          // A key already present goes through b before a fresh CatalogEntry is stored, so the
          // stored entry starts with no schemas and state Normal.
          this.entries.b(tCat);
          this.entries.X(tCat, new CatalogEntry((catalogs[i])));
        }
      }
    }

    /// <summary>
    /// Lookup is on the upper-cased name; a catalog that is not held yields null.
    /// </summary>
    public CatalogEntry FindCatalog(string cat) {
      CatalogEntry ret = null;
      string key = MetadataCache.NormalizeKey(cat);
      if ((this.entries.ContainsKey(key)))
        ret = this.entries.h(key);
      return ret;
    }

    public ColumnList<CatalogEntry> GetAllCatalogs() {
      ColumnList<CatalogEntry> cacheEntries = new ColumnList<CatalogEntry>();
      {
        PIN it = this.entries.T();
        while ((it.cm())) {
          string key = (string)it.OZ();
          cacheEntries.Add(this.entries.h((key)));
        }
      }
      return cacheEntries;
    }

    /// <summary>
    /// Creates the catalog entry on first use, so objects can be added for a catalog that
    /// AddCatalogs never named; the schema-level work is left to CatalogEntry.AddSchemaObject.
    /// </summary>
    public void AddObject(CachingDataAccess.MetadataKind type, string cat, string schema, string name, object value) {
      string key = MetadataCache.NormalizeKey(cat);
      CatalogEntry connectionEntry;
      if ((this.entries.ContainsKey(key))) {
        connectionEntry = this.entries.h(key);
      }
      else {
        connectionEntry = new CatalogEntry((cat));
        this.entries.X(key, connectionEntry);
      }
      connectionEntry.AddSchemaObject(type, schema, name, value);
    }

    /// <summary>
    /// A null return means the cache cannot answer, as distinct from an empty list. A null cat asks
    /// across every catalog and is only allowed when State is Persist, while a named cat that is
    /// not held gives an empty candidate list.
    /// </summary>
    public ColumnList<object> GetObjects(CachingDataAccess.MetadataKind type, string cat, string schema, string name) {
      ColumnList<CatalogEntry> connectionEntryList = new ColumnList<CatalogEntry>();
      if ((cat == null)) {
        connectionEntryList.Y(this.GetAllCatalogs());
      }
      else {
        CatalogEntry entry = this.FindCatalog(cat);
        if ((entry != null)) {
          connectionEntryList.Add(entry);
        }
      }

      // Catalog listing: under Persist the names of all catalogs, or of the one found, come back,
      // possibly as an empty list; otherwise null. Example: State Normal and cat null gives null
      // even with three catalogs stored.
      if ((CachingDataAccess.MetadataKind.Catalog == type)) {
        if ((cat == null && (State != CachingDataAccess.CacheStatus.Persist))) {
          return null;
        }
        if ((connectionEntryList.K() == 0 && (State != CachingDataAccess.CacheStatus.Persist))) {
          return null;
        }
        ColumnList<object> values = new ColumnList<object>();
        using (NameEnumerator<CatalogEntry> entryIt = connectionEntryList.M())
        {
            while ((entryIt.MoveNext()))
            {
                CatalogEntry connectionEntry = entryIt.Current;
                values.Add(connectionEntry.GetName());
            }
        }
        return values;
      }

      // For the lower kinds an empty candidate list gives null even under Persist.
      if ((cat == null && (State != CachingDataAccess.CacheStatus.Persist))) {
        return null;
      }
      if ((connectionEntryList.K() == 0)) {
        return null;
      }
      ColumnList<object> valueList = new ColumnList<object>();
      using (NameEnumerator<CatalogEntry> entryIt = connectionEntryList.M())
      {
          while ((entryIt.MoveNext()))
          {
              CatalogEntry connectionEntry = entryIt.Current;
              // CatalogEntry.GetObjects takes the schema as its second argument and the object
              // name as its third; one catalog answering null makes the whole merged result null,
              // so this method returns no partial results.
              var values = connectionEntry.GetObjects(type, schema, name);
              if ((values == null))
                  return null;
              valueList.Y(values);
          }
      }
      return valueList;
    }

    /// <summary>
    /// Example: minExpiredSeconds 300 gives a threshold of 300000, which the difference between a
    /// new ArrayCopier.e() reading and created must exceed; a negative created returns false at
    /// once.
    /// </summary>
    public bool IsExpired(int minExpiredSeconds)
    {
      if ((this.created < 0)) {
        return false;
      }
      var curTime = ArrayCopier.e();
      var tt = curTime - this.created;
      return tt > minExpiredSeconds * 1000;
    }

    /// <summary>
    /// The constructor's fresh reading is overwritten with the original's so the copy expires at
    /// the same moment; the entry map goes through its own Clone.
    /// </summary>
    public CacheStore Clone()
    {
      CacheStore pConnectionEntry = new CacheStore();
      pConnectionEntry.State = this.State;
      pConnectionEntry.created = this.created;
      pConnectionEntry.entries = (RenameMap<string, CatalogEntry>) this.entries.Clone();
      return pConnectionEntry;
    }
    #endregion
  }
}
