/*
 * Builds SQL with a copy of the MySQL rebuild options that has offset use turned off, and reports
 * the dialect name "MySQLNoOffset".
 */
namespace Licensing
{
	using EvdeFen.Sql;

	internal sealed class MySqlNoOffsetBuilder : SqlBuilder
	{
		public MySqlNoOffsetBuilder()
			: base(null)
		{
			RebuildOptions rebuildOptions = RebuildOptions.MySQL.Clone();
			rebuildOptions.SetUseOffset(false);
			SetBuildOptions(rebuildOptions);
		}

		public override string GetDialect()
		{
			return "MySQLNoOffset";
		}

		public override SqlBuilder Clone()
		{
			return new MySqlNoOffsetBuilder();
		}
	}
}
