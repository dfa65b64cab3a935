/*
 * Implements IDataConnection with members that report nothing: metadata lookups return empty
 * arrays, most other queries return null, and the setter and function registration do nothing.
 */
namespace Licensing
{
	using EvdeFen.Sql;

	internal class StubDataConnection : IDataConnection
	{
		/// <summary>
		/// This field is never assigned in this class, so GetConnectionProperty returns null.
		/// </summary>
		private IPropertyBag properties;

		public string GetCatalogName()
		{
			return null;
		}

		public string GetSchemaName()
		{
			return null;
		}

		public ItemList<string> ListConnectionPropertyNames()
		{
			return null;
		}

		/// <summary>
		/// Any LogException from the property bag is caught and turned into null, so callers get
		/// the same result as for a missing property.
		/// </summary>
		public string GetConnectionProperty(string name)
		{
			try
			{
				return properties == null ? null : properties.GetValue(name);
			}
			catch (LogException)
			{
				return null;
			}
		}

		/// <summary>
		/// Ignores its arguments, so a later GetConnectionProperty call still cannot read the
		/// value.
		/// </summary>
		public void SetConnectionProperty(string name, string value)
		{
		}

		/// <summary>
		/// Returning empty arrays rather than null lets callers loop over the results without a
		/// null check.
		/// </summary>
		public TableInfo[] GetTables(string catalog, string schema, string table)
		{
			return new TableInfo[0];
		}

		public TableInfo[] GetViews(string catalog, string schema, string view)
		{
			return new TableInfo[0];
		}

		public ColumnInfo[] GetColumns(string catalog, string schema, string table)
		{
			return new ColumnInfo[0];
		}

		public SpInfo[] GetProcedures(string catalog, string schema, string procedure)
		{
			return new SpInfo[0];
		}

		public SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure)
		{
			return new SpParameterInfo[0];
		}

		public object GetDbOption(DbOptions option)
		{
			return null;
		}

		public void RegisterFunction(IFunction function)
		{
		}

		public IFunctionResolver GetFunctionResolver(SqlStatement statement)
		{
			return null;
		}

		public ILogger GetLogger()
		{
			return null;
		}
	}
}
