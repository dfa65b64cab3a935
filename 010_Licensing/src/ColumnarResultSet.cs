/*
 * Reads one cell of the current row from a columnar Thrift row set, where each TColumn carries one
 * typed value list and a null bitmap. GetValue picks its branch by which __isset flag the column
 * has, asks ResultSetBase.IsNullValue about RowIndex, and then returns either the raw list element
 * or the result of the base class's ConvertValue for the requested type code. The two constructors
 * only forward to ResultSetBase, which owns the cursor state (CurrentRowSet, RowIndex, Metadata)
 * that GetValue reads.
 */
using EvdeFen.Sql;

namespace Licensing {
  /// <summary>
  /// Value Mapping
  /// </summary>
  internal class ColumnarResultSet : ResultSetBase {
    public ColumnarResultSet(TTableSchema schema, TRowSet rowSet, AliasRegistry aliases)
      : base(schema, rowSet, aliases) {
    }
    public ColumnarResultSet(SqlParser parser, TTableSchema schema, TOperationHandle operationHandle, ThriftClients.ThriftServiceClient client, int fetchSize, int reserved, AliasRegistry aliases, ITransport transport)
      : base(parser, schema, operationHandle, client, fetchSize, reserved, aliases, transport) {
    }
    /// <summary>
    /// GetValue
    /// </summary>
    /// <param name="column"></param>
    /// <param name="targetType"></param>
    /// <returns>object</returns>
    public override object GetValue(int column, int targetType) {
      // column is a zero-based index into both the row set's column list and Metadata.
      TColumn m = this.CurrentRowSet.W()[column];
      if (m.__isset.stringVal) {
        // The null check comes first in every branch, so a null cell yields null whatever
        // targetType asks for.
        if (ResultSetBase.IsNullValue(this.RowIndex, m.T().d())) {
          return null;
        } else if (targetType == 16 && this.Metadata[column].GetDataType() == targetType) {
          return m.T().X()[this.RowIndex];
        } else {
          object obj = m.T().X()[this.RowIndex];
          // -99 comes from the one-argument GetValue. For string columns whose metadata type is 6,
          // 5 or 17, the value is converted to that metadata type. Any other string column passes
          // -99 to ConvertValue, which has no case for it and returns the string unchanged.
          if (targetType == -99) {
            if (this.Metadata[column].GetDataType() == 6 || this.Metadata[column].GetDataType() == 5 || this.Metadata[column].GetDataType() == 17) {
              return ConvertValue(obj, this.Metadata[column].GetDataType());
            }
          }
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.binaryVal) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.J().o())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.J().h()[this.RowIndex];
        } else {
          object obj = m.J().h()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.boolVal) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.b().h())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.b().q()[this.RowIndex];
        } else {
          object obj = m.b().q()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.byteVal) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.X().d())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.X().q()[this.RowIndex];
        } else {
          object obj = m.X().q()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.doubleVal) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.i().d())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == 8 && this.Metadata[column].GetDataType() == targetType) {
          return m.i().q()[this.RowIndex];
        } else {
          object obj = m.i().q()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.i16Val) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.M().d())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.M().q()[this.RowIndex];
        } else {
          object obj = m.M().q()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.i32Val) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.u().h())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.u().q()[this.RowIndex];
        } else {
          object obj = m.u().q()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else if (m.__isset.i64Val) {
        if (ResultSetBase.IsNullValue(this.RowIndex, m.h().s())) {
          return null;
        } else if (this.Metadata[column].GetDataType() == targetType) {
          return m.h().a()[this.RowIndex];
        } else {
          object obj = m.h().a()[this.RowIndex];
          return ConvertValue(obj, targetType);
        }
      } else {
        // A column with none of the handled flags set throws a LogException naming the metadata
        // type code.
        throw new LogException("ResultSet", "It doesn't support the data type [" + this.Metadata[column].GetDataType() + "].");
      }
    }
  }
}
