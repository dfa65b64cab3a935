/*
 * Turns a column type string into a tree of ColumnNode objects by recursive descent over tokens
 * from TypeNameTokenizer. ParseType reads one token and dispatches on it. MAP, STRUCT and ARRAY
 * recurse for their inner types, while decimal, varchar and char read their numbers in
 * parentheses. Any other token becomes a leaf whose type code comes from TypeMapper.MapTypeName.
 * Every leaf takes its catalog, schema and table name from the given SqlTable, so a null table
 * throws NullReferenceException.
 */
using System;
using EvdeFen.Sql;

namespace Licensing {
	internal class TypeNameParser {
		public TypeNameParser() {
		}

		public static ColumnNode Parse(string name, string typeText, SqlTable table) {
			ColumnNode node = ParseType(name, new TypeNameTokenizer(typeText), table);
			return node;
		}

		/// <summary>
		/// One token is consumed here. Each helper consumes the rest of its own type, leaving the
		/// tokenizer just after it for the caller.
		/// </summary>
		private static ColumnNode ParseType(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			string typeName = tokenizer.ReadToken();
			ColumnNode returnValue;

			if (StringUtil2.e(typeName, "MAP")) {
				returnValue = ParseMap(name, tokenizer, table);
			} else if (StringUtil2.e(typeName, "STRUCT")) {
				returnValue = ParseStruct(name, tokenizer, table);
			} else if (StringUtil2.e(typeName, "ARRAY")) {
				returnValue = ParseArray(name, tokenizer, table);
			} else if (StringUtil2.e(typeName, "decimal")) {
				returnValue = ParseDecimal(name, tokenizer, table);
			} else if (StringUtil2.e(typeName, "varchar")) {
				returnValue = ParseVarchar(name, tokenizer, table);
			} else if (StringUtil2.e(typeName, "char")) {
				returnValue = ParseChar(name, tokenizer, table);
			} else {
				// Plain leaves carry no size, precision or scale; the extra list pairs
				// SystemDataType with the QA.o result for the type code.
				int dataType = TypeMapper.MapTypeName(typeName);
				ColumnList<string> extra = new ColumnList<string>();
				extra.Add("SystemDataType");
				extra.Add(QA.o(dataType));
				returnValue = ColumnNode.ForColumn(name, new ColumnInfo(
					0,
					table.GetCatalog(),
					table.GetSchema(),
					table.GetName(),
					name,
					dataType,
					0,
					0,
					0,
					0,
					false,
					true,
					false,
					true,
					false,
					false,
					false,
					null,
					null,
					extra
					)
				);
			}
			return returnValue;
		}

    /// <summary>
    /// create Decimal type
    /// </summary>
		private static ColumnNode ParseDecimal(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			// The form must be (precision, scale), and both numbers go through int.Parse, so a
			// non-numeric token throws FormatException. For example, decimal(10,2) stores
			// precision 10 and scale 2.
			tokenizer.Expect("(");
			string precision = tokenizer.ReadToken();
			tokenizer.Expect(",");
			string scale = tokenizer.ReadToken();
			tokenizer.Expect(")");

			int dataType = TypeMapper.MapTypeName("decimal");
			ColumnList<string> extra = new ColumnList<string>();
			extra.Add("SystemDataType");
			extra.Add(QA.o(dataType));
			ColumnNode node = ColumnNode.ForColumn(name, new ColumnInfo(
				0,
				table.GetCatalog(),
				table.GetSchema(),
				table.GetName(),
				name,
				dataType,
				0,
				0,
				int.Parse(precision),
				int.Parse(scale),
				false,
				true,
				false,
				true,
				false,
				false,
				false,
				null,
				null,
				extra));
			return node;
		}

    /// <summary>
    /// create varchar type
    /// </summary>
		private static ColumnNode ParseVarchar(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			// varchar(n) stores n in the size argument, with precision and scale left at 0.
			tokenizer.Expect("(");
			string size = tokenizer.ReadToken();
			tokenizer.Expect(")");

			int dataType = TypeMapper.MapTypeName("varchar");
			ColumnList<string> extra = new ColumnList<string>();
			extra.Add("SystemDataType");
			extra.Add(QA.o(dataType));
			ColumnNode node = ColumnNode.ForColumn(name, new ColumnInfo(
				0,
				table.GetCatalog(),
				table.GetSchema(),
				table.GetName(),
				name,
				dataType,
				0,
				int.Parse(size),
				0,
				0,
				false,
				true,
				false,
				true,
				false,
				false,
				false,
				null,
				null,
				extra));
			return node;
		}

    /// <summary>
    /// create char type
    /// </summary>
		private static ColumnNode ParseChar(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			tokenizer.Expect("(");
			string size = tokenizer.ReadToken();
			tokenizer.Expect(")");

			int dataType = TypeMapper.MapTypeName("char");
			ColumnList<string> extra = new ColumnList<string>();
			extra.Add("SystemDataType");
			extra.Add(QA.o(dataType));
			ColumnNode node = ColumnNode.ForColumn(name, new ColumnInfo(
				0,
				table.GetCatalog(),
				table.GetSchema(),
				table.GetName(),
				name,
				dataType,
				0,
				int.Parse(size),
				0,
				0,
				false,
				true,
				false,
				true,
				false,
				false,
				false,
				null,
				null,
				extra));
			return node;
		}

		private static ColumnNode ParseMap(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			tokenizer.Expect("<");
			// The key is parsed with an empty name and only checked with IsPlain. It is not kept,
			// so the result wraps only the value type.
			ColumnNode keyNode = ParseType("", tokenizer, table);
			if (!keyNode.IsPlain()) {
				throw new LogException("", "The key type must be a primitive type in map.");
			} else {
				tokenizer.Expect(",");
				ColumnNode node = ColumnNode.FromWrapped(name, ParseType("", tokenizer, table));
				tokenizer.Expect(">");
				return node;
			}
		}

    /// <summary>
    /// create Struct type
    /// </summary>
		private static ColumnNode ParseStruct(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			tokenizer.Expect("<");
			ColumnNode node = ColumnNode.FromName(name);

			while (true) {
				// Fields are read as name : type pairs until the token after a field is not a
				// comma. That token, the closing > in well-formed input, is consumed here, so no
				// Expect(">") follows. For STRUCT<a:int,b:string>, the loop adds a, then b, and
				// stops on >.
				string fieldName = tokenizer.ReadToken();
				tokenizer.Expect(":");
				ColumnNode child = ParseType(fieldName, tokenizer, table);
				string separator = tokenizer.ReadToken();
				node.AddChild(child);
				if (separator == null || !separator.Equals(",")) {
					break;
				}
			}

			return node;
		}

    /// <summary>
    /// create Array type
    /// </summary>
		private static ColumnNode ParseArray(string name, TypeNameTokenizer tokenizer, SqlTable table) {
			tokenizer.Expect("<");
			ColumnNode elementNode = ParseType("", tokenizer, table);
			// The element type becomes the single child with index 0, and a closing > must follow
			// it.
			ColumnNode node = ColumnNode.FromIndexed(name, elementNode, 0);
			tokenizer.Expect(">");
			return node;
		}
	}
}
