// Reduced stand-ins for the query path of the provider, which stays out of this build: the files
// HiveConnection.cs, SqlDialectRegistry.cs and System.Data.CData.ApacheHive.Types.cs need the SQL engine,
// the Thrift runtime and base classes that are not in the repository. Only the members the public
// façade calls are here. HiveConnection keeps the settings; connecting to a server is not possible in
// this build and says so.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace Licensing
{
	internal abstract class HiveConnection
	{
		public int retryCount = -1;
		private readonly string edition;
		private Dictionary<string, object> connectionProperties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		protected HiveConnection(string edition)
		{
			this.edition = edition;
		}

		internal void AttachProperties(Dictionary<string, object> properties)
		{
			connectionProperties = properties;
		}

		public string GetConnectionProperty(string name)
		{
			object value;
			return connectionProperties.TryGetValue(ExpressionUtil.ToCorePropertyName(name), out value) ? value as string : null;
		}

		public int GetIntegerProperty(string name, int defaultVal)
		{
			int value;
			return int.TryParse(GetConnectionProperty(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : defaultVal;
		}

		internal int GetTimeout()
		{
			// The default of 15 is kept when Timeout is missing or does not parse.
			return GetIntegerProperty("Timeout", 15);
		}

		public string GetCatalogName()
		{
			return GetConnectionProperty("Database");
		}

		/// <summary>No connection to a server is made in this build.</summary>
		public bool IsConnected()
		{
			return false;
		}

		/// <summary>The log and the schema definition serve queries, which this build cannot run.</summary>
		public void SetLogSink(object sink) { }
		public void SetCommandOptions(CommandOptions options) { }

		private LogException NotInBuild(string operation)
		{
			return new LogException(operation, "Connecting to Apache Hive (" + edition + ") needs the provider's SQL engine and Thrift client, which are not part of this build.");
		}

		public virtual void Open() { throw NotInBuild("Open"); }
		public virtual void Close() { }
		public void SetIsolation(int level) { throw NotInBuild("SetIsolation"); }
		public void StartTransaction() { throw NotInBuild("StartTransaction"); }
		public void CommitWork() { throw NotInBuild("CommitWork"); }
		public void RollbackWork() { throw NotInBuild("RollbackWork"); }
		internal DataTable GetSchema(string collection, string[] restrictions) { throw NotInBuild("GetSchema"); }
		internal CData.Sql.IResultSet Execute(string sql, int timeout) { throw NotInBuild("Execute"); }
	}

	internal sealed class NativeConnection : HiveConnection
	{
		internal NativeConnection(string edition) : base(edition) { }
	}

	internal static class SqlDialectRegistry
	{
		internal static DbOptionBuilder OptionBuilder = new DbOptionBuilder();
	}

	/// <summary>The SQL options of the dialect; SqlDialectRegistry.cs sets none of those the façade
	/// reads, so their defaults apply.</summary>
	internal sealed class DbOptionBuilder
	{
		internal bool GetConfigAsBoolean(CData.Sql.DbOptions option, bool defaultValue)
		{
			return defaultValue;
		}
	}

	/// <summary>User functions registered for the provider's queries. No query runs in this build, so
	/// no function would ever be called: none is kept.</summary>
	internal static class FunctionRegistry
	{
		internal static void Register(CData.Sql.IFunction function)
		{
		}
	}
}

namespace CData.Sql
{
	public enum DbOptions
	{
		SupportTransaction,
	}

	/// <summary>A user defined function; nothing in this build calls one.</summary>
	public interface IFunction
	{
	}

	public interface IResultSet
	{
		bool Next();
		void Close();
		object GetValue(int colIndex);
		int GetColumnCount();
		int GetRowsAffected();
	}

	public class TransformEventArgs : EventArgs
	{
	}
}

namespace System.Data.CData.ApacheHive
{
	public interface ISchemaDefinition
	{
		System.Collections.Generic.List<string> ListSchemas();
		string GetSchema(string schemaName);
	}

	public delegate void RowUpdatedEventHandler(object sender, System.Data.Common.RowUpdatedEventArgs e);
	public delegate void RowUpdatingEventHandler(object sender, System.Data.Common.RowUpdatingEventArgs e);
	public delegate void SyncTransformEventHandler(object sender, global::CData.Sql.TransformEventArgs e);
}
