// ADO.NET base layer the public façade (System/Data/CData/ApacheHive) derives from, written for this
// build from the façade's calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.CData.ApacheHive;
using System.Data.Common;
using System.Globalization;
using CData.Sql;

namespace Licensing
{
	/// <summary>
	/// Holds the state shared by the derived connection: the connection string, the settings keyed
	/// without regard to case, the native HiveConnection, and the log and sync-transform handlers.
	/// </summary>
	public abstract class ConnectionBase : DbConnection
	{
		public delegate void LogEventHandler(object sender, string message);

		internal string _connectionString;
		/// <summary>
		/// ConfigurationTest stores keys through ToCorePropertyName, so "Auth Scheme" and
		/// "authscheme" land in one entry.
		/// </summary>
		internal Dictionary<string, object> properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		/// <summary>
		/// This may be null when no native connection exists; Close and Destroy work with the field
		/// directly.
		/// </summary>
		internal HiveConnection netConnection;
		internal LogEventHandler log;
		internal SyncTransformEventHandler syncSchemaTransform;
		internal SyncTransformEventHandler syncRowTransform;

		internal abstract DbConnectionStringBuilder ConnString { get; }
		internal abstract HiveConnection DataConnection { get; }

		/// <summary>The native connection, after the licence check (CheckTrialLimits) has passed:
		/// every entry that would reach the server comes through here, so none is attempted without
		/// a licence.</summary>
		internal HiveConnection LicensedConnection()
		{
			// DataConnection's getter runs before the check, so any work it does happens even if
			// CheckTrialLimits then throws. The cast throws InvalidCastException for any subclass
			// other than ApacheHiveConnection.
			HiveConnection connection = DataConnection;
			((ApacheHiveConnection)this).CheckTrialLimits();
			return connection;
		}

		public override void Open()
		{
			// Every Open passes the licence check again before the native Open.
			LicensedConnection().Open();
		}

		public override void Close()
		{
			// Close reads the field rather than DataConnection, so it never triggers the check and
			// does nothing when no native connection exists.
			if (netConnection != null)
				netConnection.Close();
		}

		/// <summary>Drops the native connection and its settings (the connection string changed).</summary>
		internal void Destroy()
		{
			// The connection is closed before its reference is dropped; clearing the reference
			// first would leave it open and unreachable.
			Close();
			netConnection = null;
			properties.Clear();
		}

		/// <summary>Result details of the last statement; none has run in this build.</summary>
		internal Hashtable GetLastResultPlus()
		{
			// A new empty table is returned on each call, so a caller can change it without
			// affecting others.
			return new Hashtable();
		}

		internal void TestConnectionCore()
		{
			// Opening and then closing is the whole test. A failed check or open throws out of
			// Open before Close runs; on success the connection is left closed.
			Open();
			Close();
		}

		internal DataTable GetSchemaInternal(string collection, string[] restrictions)
		{
			// Schema requests also go through the licence check.
			return LicensedConnection().GetSchema(collection, restrictions);
		}

		/// <summary>Applies the given settings to the connection; returns the settings not known.</summary>
		internal string ConfigurationTest(ConfigParser config)
		{
			// A key is stored only if ConnString.ContainsKey accepts it; names it rejects are
			// returned comma-joined. For example, "Server=h;Foo=1" returns "Foo" when only Server
			// is known. A repeated key overwrites the earlier value.
			List<string> unknown = new List<string>();
			foreach (KeyValuePair<string, string> pair in config.Settings)
			{
				if (ConnString.ContainsKey(pair.Key))
					properties[ExpressionUtil.ToCorePropertyName(pair.Key)] = pair.Value;
				else
					unknown.Add(pair.Key);
			}
			// Returns "" when every key was accepted.
			return string.Join(",", unknown.ToArray());
		}
	}

	/// <summary>The reader over a result set. No result set reaches a reader in this build (the query
	/// engine is not part of it), so what needs column metadata or reading ahead is not built.</summary>
	public abstract class DataReaderBase : DbDataReader
	{
		/// <summary>
		/// Every row advance and value read goes through this result set.
		/// </summary>
		private IResultSet results;
		/// <summary>
		/// This flag makes Close act only once, and makes Read return false after closing.
		/// </summary>
		private bool closed;
		protected EventHandler closedHandlers;

		internal DataReaderBase(IResultSet results, string schemaTableName, int behavior)
		{
			this.results = results;
		}

		private static NotSupportedException NotInBuild()
		{
			return new NotSupportedException("Column metadata and reading ahead need the query engine, which is not part of this build.");
		}

		/// <summary>
		/// Results are never nested, so the depth is 0.
		/// </summary>
		internal int GetDepth() { return 0; }
		internal int GetFieldCount() { return results.GetColumnCount(); }
		internal bool GetIsClosed() { return closed; }
		internal int GetRecordsAffected() { return results.GetRowsAffected(); }
		internal bool GetHasRows() { throw NotInBuild(); }

		/// <summary>
		/// Once closed, Read returns false without touching the result set.
		/// </summary>
		public override bool Read() { return !closed && results.Next(); }

		/// <summary>
		/// A reader carries one result set, so there is never a next one.
		/// </summary>
		public override bool NextResult() { return false; }

		public override void Close()
		{
			if (closed)
				return;
			closed = true;
			// The result set is closed before the handlers are raised, so a listener already sees
			// a closed reader.
			results.Close();
			if (closedHandlers != null)
				closedHandlers(this, EventArgs.Empty);
		}

		public override DataTable GetSchemaTable() { throw NotInBuild(); }
		public override string GetName(int ordinal) { throw NotInBuild(); }
		public override int GetOrdinal(string name) { throw NotInBuild(); }
		public override Type GetFieldType(int ordinal) { throw NotInBuild(); }
		public override string GetDataTypeName(int ordinal) { throw NotInBuild(); }

		public override object GetValue(int ordinal)
		{
			object value = results.GetValue(ordinal);
			// A null becomes DBNull.Value; IsDBNull relies on this.
			return value ?? DBNull.Value;
		}

		public override int GetValues(object[] values)
		{
			// Copies at most as many values as fit: a 3-slot array with 5 columns fills 3 slots
			// and returns 3.
			int n = Math.Min(values.Length, GetFieldCount());
			for (int k = 0; k < n; k++)
				values[k] = GetValue(k);
			return n;
		}

		public override bool IsDBNull(int ordinal) { return GetValue(ordinal) == DBNull.Value; }
		/// <summary>
		/// The typed getters convert with the invariant culture, so text such as "1.5" parses the
		/// same on every machine. A DBNull value makes the numeric, boolean and date conversions
		/// throw InvalidCastException.
		/// </summary>
		public override bool GetBoolean(int ordinal) { return Convert.ToBoolean(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override byte GetByte(int ordinal) { return Convert.ToByte(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override char GetChar(int ordinal) { return Convert.ToChar(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override DateTime GetDateTime(int ordinal) { return Convert.ToDateTime(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override decimal GetDecimal(int ordinal) { return Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override double GetDouble(int ordinal) { return Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override float GetFloat(int ordinal) { return Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override short GetInt16(int ordinal) { return Convert.ToInt16(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override int GetInt32(int ordinal) { return Convert.ToInt32(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override long GetInt64(int ordinal) { return Convert.ToInt64(GetValue(ordinal), CultureInfo.InvariantCulture); }
		public override string GetString(int ordinal) { return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture); }
		/// <summary>
		/// This is a direct unboxing cast, so the stored value must already be a Guid; text is not
		/// converted. GetTimeSpanValue works the same way.
		/// </summary>
		public override Guid GetGuid(int ordinal) { return (Guid)GetValue(ordinal); }
		internal TimeSpan GetTimeSpanValue(int ordinal) { return (TimeSpan)GetValue(ordinal); }
		internal BigDecimalValue GetBigDecimalValue(int ordinal) { return new BigDecimalValue(GetDecimal(ordinal)); }
		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) { throw NotInBuild(); }
		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) { throw NotInBuild(); }

		/// <summary>
		/// DbEnumerator walks the rows by calling Read.
		/// </summary>
		public override IEnumerator GetEnumerator() { return new DbEnumerator(this); }
	}

	/// <summary>A decimal value as the reader returns it (GetBigDecimal).</summary>
	internal sealed class BigDecimalValue
	{
		private readonly decimal value;
		internal BigDecimalValue(decimal value) { this.value = value; }
		/// <summary>
		/// The scale sits in bits 16–23 of the flags word, which is element 3 of GetBits; 12.340m
		/// has scale 3.
		/// </summary>
		internal int GetScale() { return (decimal.GetBits(value)[3] >> 16) & 0xFF; }
		/// <summary>
		/// Precision is the integer-part digits plus the scale. 12.340m gives 2 + 3 = 5. For 0.05m
		/// the integer part "0" trims to empty, giving 0 + 2 = 2.
		/// </summary>
		internal int GetPrecision() { return decimal.Truncate(Math.Abs(value)).ToString(CultureInfo.InvariantCulture).TrimStart('0').Length + GetScale(); }
		/// <summary>
		/// Zero counts as positive.
		/// </summary>
		internal bool IsPositive() { return value >= 0; }
		public override string ToString() { return value.ToString(CultureInfo.InvariantCulture); }
	}

	public abstract class DataAdapterBase : DbDataAdapter
	{
		/// <summary>
		/// Starts at 1; SetUpdateBatchSize stores any value without checking it.
		/// </summary>
		private int updateBatchSize = 1;
		internal int GetUpdateBatchSize() { return updateBatchSize; }
		internal void SetUpdateBatchSize(int size) { updateBatchSize = size; }
		protected abstract ConnectionBase GetConnection();
	}

	public abstract class DbParameterBase : DbParameter
	{
		/// <summary>
		/// Until ResetDbType or a setter runs, this holds DbType.AnsiString, the enum's zero value,
		/// rather than String.
		/// </summary>
		private DbType dbType;
		internal bool dbTypeSet;
		private ParameterDirection direction = ParameterDirection.Input;
		private bool isNullable;
		private string parameterName = "";
		private int size;
		private string sourceColumn = "";
		private bool sourceColumnNullMapping;
		private DataRowVersion sourceVersion = DataRowVersion.Current;
		private object value;

		/// <summary>A parameter name is marked by '@'.</summary>
		internal static bool IsParameterName(string name) { return name != null && name.StartsWith("@"); }

		/// <summary>
		/// Reset returns to String and marks the type as not explicitly set.
		/// </summary>
		public override void ResetDbType() { dbType = DbType.String; dbTypeSet = false; }
		/// <summary>
		/// This overload lets a caller choose whether the type counts as explicitly set; the
		/// single-argument overload always marks it set.
		/// </summary>
		internal void SetDbType(DbType type, bool typeSet) { dbType = type; dbTypeSet = typeSet; }

		internal DbType GetDbType() { return dbType; }
		internal void SetDbType(DbType type) { dbType = type; dbTypeSet = true; }
		internal ParameterDirection GetDirection() { return direction; }
		internal void SetDirection(ParameterDirection value) { direction = value; }
		internal bool GetIsNullable() { return isNullable; }
		internal void SetIsNullable(bool value) { isNullable = value; }
		internal string GetParameterName() { return parameterName; }
		internal void SetParameterName(string value) { parameterName = value; }
		internal int GetSize() { return size; }
		internal void SetSize(int value) { size = value; }
		internal string GetSourceColumn() { return sourceColumn; }
		internal void SetSourceColumn(string value) { sourceColumn = value; }
		internal bool GetSourceColumnNullMapping() { return sourceColumnNullMapping; }
		internal void SetSourceColumnNullMapping(bool value) { sourceColumnNullMapping = value; }
		internal DataRowVersion GetSourceVersion() { return sourceVersion; }
		internal void SetSourceVersion(DataRowVersion value) { sourceVersion = value; }
		internal object GetValue() { return value; }
		internal void SetValue(object value) { this.value = value; }
	}

	public abstract class DbParameterCollectionBase : DbParameterCollection
	{
	}

	public abstract class DbProviderFactoryBase : DbProviderFactory
	{
	}

	public abstract class TypeEditorBase : System.Drawing.Design.UITypeEditor
	{
		/// <summary>The About text is read-only: the editor hands the value back unchanged.</summary>
		internal object OpenStringEditor(int kind, ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			// The kind, context and provider arguments are not consulted.
			return value;
		}
	}
}
