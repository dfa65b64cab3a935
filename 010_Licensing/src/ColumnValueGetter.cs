/*
 * Reads one cell of the current row from a Thrift row set and converts it for the caller. The raw
 * value comes from whichever typed member of the column value is set.
 */
namespace Licensing
{
	internal class ColumnValueGetter : ResultRowReader
	{
		public ColumnValueGetter(TTableSchema schema, TRowSet rows, ResultSchema resultSchema)
			: base(schema, rows, resultSchema)
		{
		}

		public ColumnValueGetter(EvdeFen.Sql.SqlParser parser, TTableSchema schema, TOperationHandle operationHandle, ThriftClients.ThriftServiceClient client, int fetchSize, int maxRows, ResultSchema resultSchema, ITransport transport)
			: base(parser, schema, operationHandle, client, fetchSize, maxRows, resultSchema, transport)
		{
		}

		public override object GetValue(int column, int targetType)
		{
			object value;
			// rowSet, rowIndex and columns come from the ResultRowReader base and pick the current
			// row and the column metadata.
			TRow row = rowSet.GetRows()[rowIndex];
			TColumnValue columnValue = row.GetColVals()[column];
			// Members are checked in the order string, i16, i32, i64, bool, byte, double, and the
			// first one set wins.
			if (columnValue.__isset.stringVal)
			{
				value = columnValue.GetStringVal().GetValue();
				// When targetType is -99 and the column's data type is 6, 5 or 17, the string is
				// converted to the column's own type rather than to targetType. TypeMapper gives 6
				// to timestamp and 5 to date.
				if (targetType == -99 && (columns[column].GetDataType() == 6 || columns[column].GetDataType() == 5 || columns[column].GetDataType() == 17))
				{
					return ConvertValue(value, columns[column].GetDataType());
				}
			}
			else if (columnValue.__isset.i16Val)
			{
				value = columnValue.GetI16Val().GetValue();
			}
			else if (columnValue.__isset.i32Val)
			{
				value = columnValue.GetI32Val().GetValue();
			}
			else if (columnValue.__isset.i64Val)
			{
				value = columnValue.GetI64Val().GetValue();
			}
			else if (columnValue.__isset.boolVal)
			{
				value = columnValue.GetBoolVal().GetValue();
			}
			else if (columnValue.__isset.byteVal)
			{
				value = columnValue.GetByteVal().GetValue();
			}
			else
			{
				// If none of the recognized members is set, a LogException names the column's data
				// type.
				if (!columnValue.__isset.doubleVal)
				{
					throw new LogException("ResultSet", "It doesn't support the data type [" + columns[column].GetDataType() + "].");
				}
				value = columnValue.GetDoubleVal().GetValue();
			}
			return ConvertValue(value, targetType);
		}
	}
}
