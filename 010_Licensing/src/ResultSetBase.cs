/*
 * Holds the cursor and column metadata shared by readers of Thrift row sets, leaving per-cell
 * GetValue to subclasses. One constructor wraps a row set already in hand. The other keeps the
 * operation handle and client so that Next can fetch further pages of FetchSize rows when the
 * current page runs out. BuildMetadata turns the schema's column descriptors into MetaInfo, using
 * the parsed SELECT and an AliasRegistry to recover table and column names. ConvertValue maps a
 * raw cell to a requested type code, and IsNullValue and GetRowCount read the row set's null
 * bitmaps and list sizes.
 */
using System;
using EvdeFen.Sql;

namespace Licensing {
  /// <summary>
  /// ResultSet base
  /// </summary>
  internal abstract class ResultSetBase : IResultSet {
    protected internal TTableSchema Schema;
    protected internal SqlParser Parser;
    protected internal MetaInfo[] Metadata;
    protected internal int RowIndex;
    protected internal int FetchedRowCount;
    protected internal int ColumnCount;
    protected internal ValueConverter Converter;
    protected internal int FetchSize;
    protected internal ThriftClients.ThriftServiceClient Client;
    protected internal TOperationHandle OperationHandle;
    protected internal TRowSet CurrentRowSet = null;
    /// <summary>
    /// Constructor
    /// </summary>
    protected internal ResultSetBase(TTableSchema schema, TRowSet rowSet, AliasRegistry aliases) {
      // FetchSize is set, but this constructor leaves OperationHandle null, so FetchNextRowSet
      // returns null and Next stops after these rows.
      FetchSize = 10000;
      this.Schema = schema;
      this.CurrentRowSet = rowSet;
      this.FetchedRowCount = ResultSetBase.GetRowCount(this.CurrentRowSet);
      // Parser is still null at this point, so metadata for an in-hand row set comes only from the
      // schema and aliases.
      this.Metadata = ResultSetBase.BuildMetadata(this.Parser, this.Schema, aliases);
      this.ColumnCount = this.Schema.Rm().Count;
      // RowIndex starts at -1, before the first row, so the first Next moves to row 0.
      this.RowIndex = -1;
      this.Converter = ValueConverter.awl.q();
    }
    /// <summary>
    /// FetchedRowCount starts at 0 and CurrentRowSet at null, so the first Next (RowIndex -1 &gt;=
    /// 0 - 1) fetches the first page.
    /// </summary>
    protected internal ResultSetBase(SqlParser parser, TTableSchema schema, TOperationHandle operationHandle, ThriftClients.ThriftServiceClient client, int fetchSize, int reserved, AliasRegistry aliases, ITransport transport) {
      this.Schema = schema;
      this.Parser = parser;
      this.Client = client;
      this.FetchSize = fetchSize;
      this.OperationHandle = operationHandle;
      this.Metadata = ResultSetBase.BuildMetadata(this.Parser, this.Schema, aliases);
      this.ColumnCount = this.Schema.Rm().Count;
      this.RowIndex = -1;
      this.Converter = ValueConverter.awl.q();
      this.transport = transport;
    }
    private ITransport transport = null;
    private object syncRoot = new object();
    /// <summary>
    /// Previous
    /// </summary>
    /// <returns></returns>
    public bool Previous() {
      // Previous moves only within the loaded page and returns false from row 0 or before the
      // first row.
      if (this.RowIndex <= 0) {
        return false;
      } else {
        this.RowIndex--;
        return true;
      }
    }
    /// <summary>
    /// Next
    /// </summary>
    /// <returns>bool</returns>
    public bool Next() {
      bool b = false;
      while (true) {
        // On the last loaded row the next page is fetched, and the loop runs again to step into
        // it. For example, with 3 rows loaded and RowIndex 2, a fetch happens; a 5-row page resets
        // RowIndex to -1, and the next pass sets it to 0.
        if (this.RowIndex >= this.FetchedRowCount - 1) {
          lock (this.syncRoot) {
            TRowSet nextRowSet = FetchNextRowSet();
            // A null or empty page ends iteration with false, leaving CurrentRowSet and RowIndex
            // on the old last row.
            if (nextRowSet == null || GetRowCount(nextRowSet) == 0) {
              break;
            }
            CurrentRowSet = nextRowSet;
            FetchedRowCount = GetRowCount(CurrentRowSet);
            RowIndex = -1;
          }
        } else {
          RowIndex++;
          b = true;
          break;
        }
      }
      return b;
    }
    /// <summary>
    /// Absolute
    /// </summary>
    /// <param name="rowIndex"></param>
    /// <returns></returns>
    public bool Absolute(int rowIndex) {
      if (this.RowIndex <= -1 || this.RowIndex >= this.FetchedRowCount - 1) {
        return false;
      } else {
        this.RowIndex = rowIndex;
        return true;
      }
    }
    /// <summary>
    /// Close
    /// </summary>
    public void Close() {
      // Clear is called on the same Schema.Rm() collection whose Count set ColumnCount;
      // ColumnCount and Metadata keep their values.
      this.Schema.Rm().Clear();
      this.RowIndex = -1;
      if (this.CurrentRowSet != null) {
        this.CurrentRowSet = null;
      }
      // The server operation is closed only when a client, a handle and a transport exist and the
      // transport reports IsOpen. CloseOperation then nulls the handle, so a second Close sends
      // nothing.
      if (Client != null && this.OperationHandle != null && transport != null && transport.IsOpen) {
        CloseOperation();
      }
    }
    /// <summary>
    /// GetMetadata
    /// </summary>
    /// <returns></returns>
    public ColumnInfo[] GetMetadata() {
      return this.Metadata;
    }
    public object GetValue(int column) {
      // ConvertValue has no case for -99, so a subclass decides what it means; ColumnarResultSet
      // uses it to convert strings to the column's own type for codes 5, 6 and 17.
      object value = GetValue(column, -99);
      return value;
    }
    /// <summary>
    /// GetColumnCount
    /// </summary>
    /// <returns></returns>
    public int GetColumnCount() {
      return this.ColumnCount;
    }
    /// <summary>
    /// GetRowsAffected
    /// </summary>
    /// <returns></returns>
    public int GetRowsAffected() {
      return 0;
    }
    public void AddNextPageWatcher(INextPageWatcher w) {
    }
    /// <summary>
    /// A null value stays null. Code 16 yields the value's text. Each other listed code goes
    /// through Converter.h with the text, the same code and 0. Any other code, including -99,
    /// returns the value untouched.
    /// </summary>
    protected internal object ConvertValue(object value, int dataType) {
      if (value == null) {
        return null;
      } else {
        switch (dataType) {
          case 16:
            return value.ToString();
          
          case 11:
            return Converter.h(value.ToString(), 11, 0);
          
          case 12:
            return Converter.h(value.ToString(), 12, 0);
          
          case 3:
            return Converter.h(value.ToString(), 3, 0);
          
          case 1:
            return Converter.h(value.ToString(), 1, 0);
          
          case 5:
            return Converter.h(value.ToString(), 5, 0);
          
          case 7:
            return Converter.h(value.ToString(), 7, 0);
          
          case 8:
            return Converter.h(value.ToString(), 8, 0);
          
          case 15:
            return Converter.h(value.ToString(), 15, 0);
          
          case 10:
            return Converter.h(value.ToString(), 10, 0);
          
          case 17:
            return Converter.h(value.ToString(), 17, 0);
          
          case 6:
            return Converter.h(value.ToString(), 6, 0);
          
          case 2:
            return Converter.h(value.ToString(), 2, 0);
          
          default:
            return value;
        }
      }
    }
    /// <summary>
    /// Holds one mask per bit position 0 to 7, with -128 as the top bit of a signed byte;
    /// IsNullValue picks one by row % 8.
    /// </summary>
    private static sbyte[] BitMasks = {1, 2, 4, 8, 16, 32, 64, -128};
    private static MetaInfo[] BuildMetadata(SqlParser parser, TTableSchema schema, AliasRegistry aliases) {
      ColumnList<MetaInfo> a = new ColumnList<MetaInfo>();
      ColumnList<TColumnDesc> b = (ColumnList<TColumnDesc>)schema.Rm();

      // Each column's position in the schema becomes its index, and that index also selects the
      // matching SELECT column in CreateMetaInfo.
      for (int p = 0; p < b.K(); p++) {
        a.Add(ResultSetBase.CreateMetaInfo(p, b.LN(p), parser, aliases));
      }

      MetaInfo[] m = a.s();

      return m;
    }
    private static MetaInfo CreateMetaInfo(int index, TColumnDesc desc, SqlParser parser, AliasRegistry aliases) {
      string table_cat = null;
      string table_schem = null;
      string table_name = null;
      string table_app = null;
      string columnNameRaw;
      // With a registry, a registered column alias is replaced by its column name; without one,
      // the descriptor's name is used as is.
      if (aliases != null) {
        columnNameRaw = aliases.ResolveColumnAlias(desc.h());
      } else {
        columnNameRaw = desc.h();
      }
      // 16 is the default type code, replaced by TypeMapper.MapThriftType only when the type has
      // exactly one entry and that entry is primitive.
      int dataType = 16;

      ColumnList<TTypeEntry> entries = (ColumnList<TTypeEntry>)desc.p().Rm();
      if (entries.K() == 1) {
        TTypeEntry entry = entries.LN(0);
        if (entry.__isset.primitiveEntry) {
          dataType = TypeMapper.MapThriftType(entry.Y().M());
        }
      }

      // SQLColumn Resultions
      if (parser != null) {
        SqlCollection<SqlColumn> columns = parser.GetSelect().GetColumns();
        SqlColumn column = null;
        SqlTable table = null;
        // A schema column beyond the parsed SELECT list gets no SqlColumn, and a wildcard column
        // gets no table; a column with no table of its own falls back to the SELECT's main table.
        if (index < columns.Size()) {
          column = parser.GetSelect().GetColumns().Get(index);
          if (column is SqlWildcardColumn == false) {
            table = column.GetTable();
            if (column.GetTable() == null) {
              table = parser.GetSelect().GetTable();
            }
          }
        }
        if (table != null) {
          table_cat = table.GetCatalog();
          table_schem = table.GetSchema();
          if (aliases != null) {
            table_name = aliases.ResolveAlias(table.GetName());
            table_app = aliases.ResolveAlias(table.GetAlias());
          } else {
            table_name = table.GetName();
            table_app = table.GetAlias();
          }
        } else {
          // With no table, the text before the first dot becomes the table name: a.id gives a,
          // while .id, with the dot at 0, gives none.
          int sepalatorIndex = columnNameRaw.IndexOf(".");
          if (sepalatorIndex > 0) {
            table_name = columnNameRaw.Substring(0, sepalatorIndex);
            table_app = table_name;
          }
        }

        // For wildcard or unmatched columns, the first entry from AliasByTable.T() that prefixes
        // the name, in any case, is stripped. For example, with t_orders, T_ORDERS.id becomes id,
        // and both table fields come from ResolveAlias.
        if (column == null || column is SqlWildcardColumn) {
          if (aliases != null) {
            PIN keys = aliases.AliasByTable.T();
            while (keys.cm() == true) {
              string k = (string)keys.OZ();
              if (columnNameRaw.ToLower().StartsWith(k.ToLower() + ".")) {
                columnNameRaw = columnNameRaw.Substring(k.Length + 1);
                table_name = aliases.ResolveAlias(k);
                table_app = aliases.ResolveAlias(k);
                break;
              }
            }
          } else {
            if (table_name != null) {
              if (columnNameRaw.ToLower().StartsWith(table_name.ToLower() + ".")) {
                columnNameRaw = columnNameRaw.Substring(table_name.Length + 1);
              }
            }
          }
        }
      }

      // These four values depend only on dataType (and on scale for length), so two columns with
      // the same type code get identical values.
      int scale = (int)QA.p(dataType);
      int length = QA.i(dataType, scale);
      int d = (int)QA.d(dataType);
      string columnTypeName = QA.o(dataType);

      string qName = desc.X();

      MetaInfo m = new MetaInfo(index,
        // TABLE_CAT(String) table catalog(may be null)
        table_cat,
        // TABLE_SCHEM(String) table schema(may be null)
        table_schem,
        // TABLE_NAME(String) table name
        table_name,
        table_app,
        // COLUMN_NAME(String) column name
        columnNameRaw,
        columnNameRaw,
        // DATA_TYPE
        dataType,
        0,
        scale,
        length,
        d,
        false,
        false,
        false,
        true,
        false,
        false,
        false,
        qName,
        null,
        null);

      return m;
    }
    protected internal static bool IsNullValue(int row, byte[] nulls) {
      // Rows past the bitmap's end count as non-null: a 2-byte bitmap covers rows 0 to 15, so row
      // 16 returns false. Row 10 tests byte 10 / 8 = 1 with BitMasks[10 % 8] = 4.
      int a = (nulls.Length) * 8;
      if (row >= a) {
        return false;
      } else if ((nulls[row / 8] & ResultSetBase.BitMasks[row % 8]) != 0) {
        return true;
      } else {
        return false;
      }
    }
    protected internal static int GetRowCount(TRowSet rowSet) {
      // The count is the length of the first column's value list for whichever checked flag is
      // set; a column with none of them gives 0, and a row set with no columns uses
      // rowSet.i().Count.
      if (rowSet.W().Count > 0) {
        TColumn u = rowSet.W()[0];
        if (u.__isset.stringVal) {
          return u.T().X().Count;
        } else if (u.__isset.boolVal) {
          return u.b().q().Count;
        } else if (u.__isset.byteVal) {
          return u.X().q().Count;
        } else if (u.__isset.doubleVal) {
          return u.i().q().Count;
        } else if (u.__isset.i16Val) {
          return u.M().q().Count;
        } else if (u.__isset.i32Val) {
          return u.u().q().Count;
        } else if (u.__isset.i64Val) {
          return u.h().a().Count;
        } else {
          return 0;
        }
      } else {
        return rowSet.i().Count;
      }
    }
    public abstract object GetValue(int column, int targetType);
		private TRowSet FetchNextRowSet() {
			// Next already holds syncRoot when it calls this method; C# monitors are reentrant, so
			// the nested lock does not block.
			lock (this.syncRoot) {
				if (this.OperationHandle != null) {
					// Each fetch asks for the next FetchSize rows of the operation; with no
					// handle, as after CloseOperation or with the row-set constructor, null is
					// returned.
					TFetchResultsReq request = new TFetchResultsReq(this.OperationHandle, FetchOrientation.FETCH_NEXT, FetchSize);
					TFetchResultsResp response = Client.RP(request);
					return response.RA();
				}
			}
			return null;
		}
		private void CloseOperation() {
			lock (this.syncRoot) {
				if (this.OperationHandle != null) {
					Client.RD(new TCloseOperationReq(this.OperationHandle));
					this.OperationHandle = null;
				}
			}
		}
  }
}
