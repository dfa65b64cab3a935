/*
 * Translates Thrift column type ids, and type names in any case, into the integer type codes used
 * across this namespace. Both methods give the same code for the same type. Every type without its
 * own case, including complex and unknown ones, gets 16, the same code as string.
 */
using System;

namespace Licensing
{
	internal class TypeMapper
	{
		public static int MapThriftType(ThriftTypeId typeId)
		{
			ThriftTypeId type = typeId;
			switch (type)
			{
			// Character types share the string code 16.
			case ThriftTypeId.String:
			case ThriftTypeId.Varchar:
			case ThriftTypeId.Char:
				return 16;
			case ThriftTypeId.Boolean:
				return 3;
			case ThriftTypeId.TinyInt:
				return 2;
			case ThriftTypeId.SmallInt:
				return 10;
			case ThriftTypeId.Int:
				return 11;
			case ThriftTypeId.BigInt:
				return 12;
			case ThriftTypeId.Float:
				return 15;
			case ThriftTypeId.Double:
				return 8;
			case ThriftTypeId.Timestamp:
				return 6;
			case ThriftTypeId.Binary:
				return 1;
			case ThriftTypeId.Decimal:
				return 7;
			case ThriftTypeId.Date:
				return 5;
			// Complex, null and interval types get 16, as unlisted ids do.
			case ThriftTypeId.Array:
			case ThriftTypeId.Map:
			case ThriftTypeId.Struct:
			case ThriftTypeId.Union:
			case ThriftTypeId.UserDefined:
			case ThriftTypeId.Null:
			case ThriftTypeId.IntervalYearMonth:
			case ThriftTypeId.IntervalDayTime:
				return 16;
			default:
				return 16;
			}
		}

		public static int MapTypeName(string typeName)
		{
			// Lowercasing makes the match case-insensitive: "BIGINT" gives 12. A null name throws
			// NullReferenceException here.
			string text = typeName.ToLower();
			if (text.CompareTo("boolean") == 0)
			{
				return 3;
			}
			if (text.CompareTo("tinyint") == 0)
			{
				return 2;
			}
			if (text.CompareTo("smallint") == 0)
			{
				return 10;
			}
			if (text.CompareTo("int") == 0)
			{
				return 11;
			}
			if (text.CompareTo("bigint") == 0)
			{
				return 12;
			}
			if (text.CompareTo("float") == 0)
			{
				return 15;
			}
			if (text.CompareTo("double") == 0)
			{
				return 8;
			}
			if (text.CompareTo("string") == 0)
			{
				return 16;
			}
			if (text.CompareTo("timestamp") == 0)
			{
				return 6;
			}
			if (text.CompareTo("binary") == 0)
			{
				return 1;
			}
			if (text.CompareTo("decimal") == 0)
			{
				return 7;
			}
			if (text.CompareTo("date") == 0)
			{
				return 5;
			}
			if (text.CompareTo("char") == 0)
			{
				return 16;
			}
			// Names not matched above, such as "varchar", get 16.
			return 16;
		}
	}
}
