// Stand-in for NHibernate.JetDriver's JetDriver (not the real library): hands every connection on
// to SQLite through Mono's Mono.Data.Sqlite. The Jet connection string is set on the connection
// as it is; Mono.Data.Sqlite takes its "Data Source" (the .mdb path) as the SQLite file and
// ignores the OLE DB keys (Provider, Jet OLEDB:Database Password, ...).
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace NHibernate.JetDriver
{
    public class JetDriver : NHibernate.Driver.DriverBase
    {
        private string _dataSource;

        /// <summary>
        /// Reads the Jet connection string once; like Jet, a database file that does not exist is
        /// refused (SQLite would otherwise create an empty file at that path).
        /// </summary>
        public override void Configure(IDictionary<string, string> settings)
        {
            base.Configure(settings);
            string connectionString;
            if (settings.TryGetValue(NHibernate.Cfg.Environment.ConnectionString, out connectionString) && connectionString != null)
            {
                var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
                object dataSource;
                if (builder.TryGetValue("Data Source", out dataSource))
                    _dataSource = dataSource as string;
            }
        }

        public override DbConnection CreateConnection()
        {
            if (_dataSource != null && !File.Exists(_dataSource))
                throw new FileNotFoundException("Could not find file '" + _dataSource + "'.", _dataSource);
            return new SqliteConnection();
        }

        public override DbCommand CreateCommand()
        {
            return new SqliteCommand();
        }

        public override bool UseNamedPrefixInSql => true;

        public override bool UseNamedPrefixInParameter => true;

        public override string NamedPrefix => "@";

        public override bool SupportsMultipleOpenReaders => false;
    }
}
