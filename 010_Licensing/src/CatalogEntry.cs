/*
 * Represents one cached catalog: its name as first given, a State that decides whether its schema
 * list may be served, and a map from upper-cased schema names to SchemaEntry objects.
 * AddSchemaObject stores schema records directly and routes tables, views and procedures to the
 * matching SchemaEntry, creating one on demand. GetObjects reads back one or all schemas and
 * merges their answers. The three Set*State methods push a kind-specific state down to one schema
 * or all of them through ApplyToSchemas.
 */
using EvdeFen.Sql;

namespace Licensing {
  internal sealed class CatalogEntry {

    #region Members
    /// <summary>
    /// Only Persist lets GetObjects list schemas for a null schema name or answer with an empty
    /// schema list; MetadataCache.ApplySchemaState sets it.
    /// </summary>
    public CachingDataAccess.CacheStatus State;
    private string name;
    private RenameMap<string, SchemaEntry> schemas;
    #endregion

    #region Constructors
    public CatalogEntry(string cat)
    {
      this.name = cat;
      this.State = CachingDataAccess.CacheStatus.Normal;
      this.schemas = new RenameMap<string, SchemaEntry>();
    }
    #endregion

    #region Instance Functions
    public string GetName()
    {
      return this.name;
    }

    /// <summary>
    /// Lookup is on the upper-cased name; a schema that is not held yields null.
    /// </summary>
    public SchemaEntry FindSchema(string schema)
    {
      SchemaEntry retObj = null;
      string key = MetadataCache.NormalizeKey(schema);
      if ((this.schemas.ContainsKey(key))) {
        retObj = this.schemas.h(key);
      }
      return retObj;
    }

    public ColumnList<SchemaEntry> GetAllSchemas()
    {
      ColumnList<SchemaEntry> connectionEntryList = new ColumnList<SchemaEntry>();
      {
          PIN keyIt = this.schemas.T();
          while ((keyIt.cm()))
          {
              string key = (string)keyIt.OZ();
              connectionEntryList.Add(this.schemas.h((key)));
          }
      }
      return connectionEntryList;
    }

    public void SetTableState(string schema, CachingDataAccess.CacheStatus expireType)
    {
      this.ApplyToSchemas(CachingDataAccess.MetadataKind.Table, expireType, schema);
    }

    public void SetViewState(string schema, CachingDataAccess.CacheStatus expireType)
    {
      this.ApplyToSchemas(CachingDataAccess.MetadataKind.View, expireType, schema);
    }

    public void SetProcedureState(string schema, CachingDataAccess.CacheStatus expireType)
    {
      this.ApplyToSchemas(CachingDataAccess.MetadataKind.SP, expireType, schema);
    }

    /// <summary>
    /// For the Schema kind the key comes from name, not schema, and value must be a SchemaInfo or
    /// the cast throws InvalidCastException; MetadataCache.AddSchemas passes the schema name as
    /// name and null as schema. Both branches build a new SchemaEntry.
    /// </summary>
    public void AddSchemaObject(CachingDataAccess.MetadataKind type, string schema, string name, object value)
    {
      if ((CachingDataAccess.MetadataKind.Schema == type)) {
        string key = MetadataCache.NormalizeKey(name);
        if ((this.schemas.ContainsKey(key))) {
          this.schemas.b(key);
          this.schemas.X(key, new SchemaEntry((EvdeFen.Sql.SchemaInfo)value));
        } else {
          this.schemas.X(key, new SchemaEntry((EvdeFen.Sql.SchemaInfo)value));
        }
        return;
      }

      // Other kinds need a schema entry; when none exists one is created from a SchemaInfo built
      // with this catalog's name and the schema argument, so objects can be cached before the
      // schema list is.
      SchemaEntry entry = null;
      string hashKey = MetadataCache.NormalizeKey(schema);
      if ((this.schemas.ContainsKey(hashKey))) {
        entry = this.schemas.h(hashKey);
      }
      else {
        entry = new SchemaEntry(new EvdeFen.Sql.SchemaInfo(this.name, schema, null));
        this.schemas.X(hashKey, entry);
      }
      entry.AddObject(type, name, value);
    }

    /// <summary>
    /// Parameter names are shifted: cat is the schema to look up and schema is the object name
    /// handed to SchemaEntry.GetObjects, matching how CacheStore.GetObjects passes its own schema
    /// and name. A null cat means every schema.
    /// </summary>
    public ColumnList<object> GetObjects(CachingDataAccess.MetadataKind type, string cat, string schema)
    {
      ColumnList<SchemaEntry> connectionEntryList = new ColumnList<SchemaEntry>();
      if ((cat == null)) {
        connectionEntryList.Y(this.GetAllSchemas());
      }
      else {
        SchemaEntry entry = this.FindSchema(cat);
        if ((entry != null)) {
          connectionEntryList.Add(entry);
        }
      }

      // Schema listing mirrors the catalog rule in CacheStore: unless this entry's State is
      // Persist, a null or missing schema gives null; under Persist the SchemaInfo of each
      // candidate is returned.
      if ((CachingDataAccess.MetadataKind.Schema == type)) {
        if ((cat == null && this.State != CachingDataAccess.CacheStatus.Persist)) {
          return null;
        }
        if ((connectionEntryList.K() == 0 && this.State != CachingDataAccess.CacheStatus.Persist)) {
          return null;
        }
        ColumnList<object> values = new ColumnList<object>();
        using (NameEnumerator<SchemaEntry> entryIt = connectionEntryList.M())
        {
            while ((entryIt.MoveNext()))
            {
                SchemaEntry connectionEntry = entryIt.Current;
                values.Add(connectionEntry.GetSchemaInfo());
            }
        }
        return values;
      }

      if ((cat == null && this.State != CachingDataAccess.CacheStatus.Persist)) {
        return null;
      }
      // For table, view and procedure kinds, no candidate schema gives null whatever the state,
      // and any schema answering null voids the merged list. Example: a Persist catalog with
      // schemas A and B, both names null, where B's table state is Normal, returns null because B
      // refuses to list all its tables.
      if ((connectionEntryList.K() == 0)) {
        return null;
      }
      ColumnList<object> valueList = new ColumnList<object>();
      using (NameEnumerator<SchemaEntry> entryIt = connectionEntryList.M())
      {
          while ((entryIt.MoveNext()))
          {
              SchemaEntry connectionEntry = entryIt.Current;
              var values = connectionEntry.GetObjects(type, schema);
              if ((values == null))
                  return null;
              valueList.Y(values);
          }
      }
      return valueList;
    }

    #endregion

    #region Private Functions

    /// <summary>
    /// A null schema applies the state to every schema held; a named schema that is not held is
    /// ignored. SchemaEntry.SetState keeps Persist once set.
    /// </summary>
    private void ApplyToSchemas(CachingDataAccess.MetadataKind type, CachingDataAccess.CacheStatus expireType, string schema)
    {
      if ((schema == null)) {
        using (NameEnumerator<SchemaEntry> it = this.GetAllSchemas().M())
        {
          while ((it.MoveNext()))
          {
              SchemaEntry connectionEntry = it.Current;
              connectionEntry.SetState(type, expireType);
          }
        }
        return;
      }

      SchemaEntry entry = this.FindSchema(schema);
      if ((entry != null)) {
        entry.SetState(type, expireType);
      }
    }

    #endregion
  }
}
