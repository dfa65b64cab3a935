/*
 * Exposes query results from an IResultSet as an ADO.NET data reader, with DataReaderBase doing
 * the work. Each typed getter has an ordinal form that delegates to the base class and a name form
 * that resolves the column through GetOrdinal first. The unsigned getters reinterpret the signed
 * base values. CDataBigDecimal wraps the base class's big decimal value, so callers can read its
 * scale, precision, sign and text.
 */
using System;
using System.Data;
using System.Data.Common;
using CData.Sql;

using Licensing;

namespace System.Data.CData.ApacheHive {
	public class ApacheHiveDataReader : DataReaderBase {
		internal ApacheHiveDataReader(IResultSet results, string schemaTableName, Int32 behavior) : base(results, schemaTableName, behavior) { }
		/// <summary>
		/// The finalizer closes a reader that was never closed explicitly.
		/// </summary>
		~ApacheHiveDataReader() { Close(); }

		public event EventHandler Closed {
			// Subscribers go into the base class's closedHandlers delegate.
			add			{ closedHandlers += value; }
			remove		{ closedHandlers -= value; }
		}

		public override Object this[Int32 ordinal]		{ get { return GetValue(ordinal); } }
		/// <summary>
		/// Lookup by name goes through GetOrdinal, so a bad name fails there before any value is
		/// read.
		/// </summary>
		public override Object this[String name]		{ get { return this[GetOrdinal(name)]; } }
		public override Int32 Depth					{ get { return base.GetDepth(); } }
		public override Int32 FieldCount			{ get { return base.GetFieldCount(); } }
		public override Boolean HasRows				{ get { return base.GetHasRows(); } }
		public override Boolean IsClosed			{ get { return base.GetIsClosed(); } }
		public override Int32 RecordsAffected		{ get { return base.GetRecordsAffected(); } }
		public override Int32 VisibleFieldCount		{ get { return base.VisibleFieldCount; } }
		public override Boolean Read()				{ return base.Read(); }
		public override Boolean NextResult()		{ return base.NextResult(); }
		public override DataTable GetSchemaTable()	{ return base.GetSchemaTable(); }
		public override void Close()				{ base.Close(); }
		public override String GetName(Int32 ordinal)	{ return base.GetName(ordinal); }
		public override Object GetValue(Int32 ordinal)	{ return base.GetValue(ordinal); }
		public Object GetValue(String name)			{ return GetValue(GetOrdinal(name)); }
		public override Int32 GetValues(Object[] values){ return base.GetValues(values); }
		public override Boolean IsDBNull(Int32 ordinal)	{ return base.IsDBNull(ordinal); }
		public Boolean IsDBNull(String name)		{ return IsDBNull(GetOrdinal(name)); }
		public override Type GetFieldType(Int32 ordinal)	{ return base.GetFieldType(ordinal); }
		public Type GetFieldType(String name)		{ return GetFieldType(GetOrdinal(name)); }
		public override String GetDataTypeName(Int32 ordinal)	{ return base.GetDataTypeName(ordinal); }
		public String GetDataTypeName(String name)	{ return GetDataTypeName(GetOrdinal(name)); }
		public override Boolean GetBoolean(Int32 ordinal)	{ return base.GetBoolean(ordinal); }
		public Boolean GetBoolean(String name)		{ return GetBoolean(GetOrdinal(name)); }
		public override Byte GetByte(Int32 ordinal)	{ return base.GetByte(ordinal); }
		public Byte GetByte(String name)			{ return GetByte(GetOrdinal(name)); }
		/// <summary>
		/// This reinterprets the byte from the base class in an unchecked context. For example, 200
		/// becomes -56.
		/// </summary>
		public SByte GetSByte(Int32 ordinal)		{ return (SByte)base.GetByte(ordinal); }
		public SByte GetSByte(String name)			{ return (SByte)GetByte(GetOrdinal(name)); }
		public override Char GetChar(Int32 ordinal)	{ return base.GetChar(ordinal); }
		public Char GetChar(String name)			{ return GetChar(GetOrdinal(name)); }
		public override DateTime GetDateTime(Int32 ordinal)	{ return base.GetDateTime(ordinal); }
		public DateTime GetDateTime(String name)	{ return GetDateTime(GetOrdinal(name)); }
		public TimeSpan GetTimeSpan(Int32 ordinal)	{ return base.GetTimeSpanValue(ordinal); }
		/// <summary>
		/// This calls the base class directly instead of the ordinal overload. Both paths end in
		/// GetTimeSpanValue.
		/// </summary>
		public TimeSpan GetTimeSpan(String name)	{ return base.GetTimeSpanValue(GetOrdinal(name)); }
		public override Decimal GetDecimal(Int32 ordinal)	{ return base.GetDecimal(ordinal); }
		public Decimal GetDecimal(String name)		{ return GetDecimal(GetOrdinal(name)); }
		public override Double GetDouble(Int32 ordinal)	{ return base.GetDouble(ordinal); }
		public Double GetDouble(String name)		{ return GetDouble(GetOrdinal(name)); }
		public override Single GetFloat(Int32 ordinal)	{ return base.GetFloat(ordinal); }
		public Single GetFloat(String name)			{ return GetFloat(GetOrdinal(name)); }
		public override Guid GetGuid(Int32 ordinal)	{ return base.GetGuid(ordinal); }
		public Guid GetGuid(String name)			{ return GetGuid(GetOrdinal(name)); }
		public override Int16 GetInt16(Int32 ordinal)	{ return base.GetInt16(ordinal); }
		public Int16 GetInt16(String name)			{ return GetInt16(GetOrdinal(name)); }
		public override Int32 GetInt32(Int32 ordinal)	{ return base.GetInt32(ordinal); }
		public Int32 GetInt32(String name)			{ return GetInt32(GetOrdinal(name)); }
		public override Int64 GetInt64(Int32 ordinal)	{ return base.GetInt64(ordinal); }
		public Int64 GetInt64(String name)			{ return GetInt64(GetOrdinal(name)); }
		/// <summary>
		/// This reinterprets the signed base value rather than converting it. For example, a stored
		/// Int16 of -1 comes back as 65535, and a negative Int32 becomes a large UInt32 in the same
		/// way.
		/// </summary>
		public UInt16 GetUInt16(Int32 ordinal)		{ return (UInt16)base.GetInt16(ordinal); }
		public UInt16 GetUInt16(String name)		{ return (UInt16)GetInt16(GetOrdinal(name)); }
		public UInt32 GetUInt32(Int32 ordinal)		{ return (UInt32)base.GetInt32(ordinal); }
		public UInt32 GetUInt32(String name)		{ return (UInt32)GetInt32(GetOrdinal(name)); }
		/// <summary>
		/// A negative Int64 becomes a value above Int64.MaxValue. For example, -1 gives
		/// 18446744073709551615.
		/// </summary>
		public UInt64 GetUInt64(Int32 ordinal)		{ return (UInt64)base.GetInt64(ordinal); }
		public UInt64 GetUInt64(String name)		{ return (UInt64)GetInt64(GetOrdinal(name)); }
		public override String GetString(Int32 ordinal)	{ return base.GetString(ordinal); }
		public String GetString(String name)		{ return GetString(GetOrdinal(name)); }
		public override Int32 GetOrdinal(String name)	{ return base.GetOrdinal(name); }
		/// <summary>
		/// The offsets and length are passed unchanged to the base class, which fills the buffer
		/// and returns the count.
		/// </summary>
		public override Int64 GetBytes(Int32 ordinal, Int64 dataOffset, Byte[] buffer, Int32 bufferOffset, Int32 length) { return base.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length); }
		public Int64 GetBytes(String name, Int64 dataOffset, Byte[] buffer, Int32 bufferOffset, Int32 length) { return GetBytes(GetOrdinal(name), dataOffset, buffer, bufferOffset, length); }
		public override Int64 GetChars(Int32 ordinal, Int64 dataOffset, Char[] buffer, Int32 bufferOffset, Int32 length) { return base.GetChars(ordinal, dataOffset, buffer, bufferOffset, length); }
		public Int64 GetChars(String name, Int64 dataOffset, Char[] buffer, Int32 bufferOffset, Int32 length) { return GetChars(GetOrdinal(name), dataOffset, buffer, bufferOffset, length); }
		/// <summary>
		/// Each call wraps the base class's value in a new CDataBigDecimal.
		/// </summary>
		public CDataBigDecimal GetBigDecimal(Int32 ordinal) { return new CDataBigDecimal(GetBigDecimalValue(ordinal)); }
		public CDataBigDecimal GetBigDecimal(String name) { return GetBigDecimal(GetOrdinal(name)); }
	}

	/// <summary>
	/// This is the public view of BigDecimalValue. Scale, precision, sign and text all come
	/// straight from the wrapped value.
	/// </summary>
	public class CDataBigDecimal {
		private BigDecimalValue _bigDecimal;
		/// <summary>
		/// The internal constructor means instances come only from the data reader.
		/// </summary>
		internal CDataBigDecimal(BigDecimalValue bigDecimal) { _bigDecimal = bigDecimal; }
		public Int32 GetScale() { return _bigDecimal.GetScale(); }
		public Int32 GetPrecision() { return _bigDecimal.GetPrecision(); }
		public Boolean IsPositive() { return _bigDecimal.IsPositive(); }
		public override String ToString() { return _bigDecimal.ToString(); }
	}
}
