// A stand-in for the DataStax Cassandra C# driver (not the real library). No package is served and no
// Cassandra server runs here: only the members the data loader calls exist, and any use of a cluster or
// connection fails with NoHostAvailableException saying the server cannot be reached.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace Cassandra
{
    public class DriverException : Exception
    {
        public DriverException(string message) : base(message) { }
    }

    public class AuthenticationException : DriverException
    {
        public AuthenticationException(string message) : base(message) { }
    }

    public class NoHostAvailableException : DriverException
    {
        public NoHostAvailableException(string message) : base(message) { }
    }

    public class CassandraConnectionStringBuilder : DbConnectionStringBuilder
    {
        private string Get(string key) { object v; return TryGetValue(key, out v) ? Convert.ToString(v) : null; }
        public string[] ContactPoints
        {
            get => (Get("Contact Points") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            set => this["Contact Points"] = string.Join(",", value ?? new string[0]);
        }
        public int Port { get => int.TryParse(Get("Port"), out var p) ? p : 9042; set => this["Port"] = value; }
        public string Username { get => Get("Username"); set => this["Username"] = value; }
        public string Password { get => Get("Password"); set => this["Password"] = value; }
        public string DefaultKeyspace { get => Get("Default Keyspace"); set => this["Default Keyspace"] = value; }

        internal NoHostAvailableException Unreachable()
        {
            var host = ContactPoints.FirstOrDefault();
            return new NoHostAvailableException("All hosts tried for query failed: " + StubDb.Reach.Why("Cassandra", host, Port));
        }
    }

    public struct LocalDate
    {
        public int Year, Month, Day;
        public DateTimeOffset ToDateTimeOffset() => new DateTimeOffset(Year, Month, Day, 0, 0, 0, TimeSpan.Zero);
    }

    public struct LocalTime
    {
        public long TotalNanoseconds;
    }

    public class Builder
    {
        private string _connectionString;
        public Builder WithConnectionString(string connectionString) { _connectionString = connectionString; return this; }
        public Cluster Build() => new Cluster(new CassandraConnectionStringBuilder { ConnectionString = _connectionString });
    }

    public class Metadata
    {
        private readonly CassandraConnectionStringBuilder _b;
        internal Metadata(CassandraConnectionStringBuilder b) { _b = b; }
        /// <summary>
        /// In this stub, GetKeyspaces and GetTables throw on every call. The real driver's metadata
        /// answers them with the keyspace and table names of the connected cluster.
        /// </summary>
        public ICollection<string> GetKeyspaces() => throw _b.Unreachable();
        public ICollection<string> GetTables(string keyspace) => throw _b.Unreachable();
    }

    public class Cluster : IDisposable
    {
        internal Cluster(CassandraConnectionStringBuilder b) { Metadata = new Metadata(b); }
        public static Builder Builder() => new Builder();
        public Metadata Metadata { get; }
        /// <summary>
        /// Dispose does nothing in this stub, whereas the real Cluster shuts down its sessions and
        /// connections. This stub never opens any.
        /// </summary>
        public void Dispose() { }
    }
}

namespace Cassandra.Data
{
    public class CqlConnection : StubDb.ClosedConnection
    {
        public CqlConnection(string connectionString) : base(connectionString) { }
        public override string Database => new CassandraConnectionStringBuilder { ConnectionString = ConnectionString }.DefaultKeyspace;
        public override string DataSource => ConnectionString;
        protected override Exception Unreachable() => new CassandraConnectionStringBuilder { ConnectionString = ConnectionString }.Unreachable();
        protected override DbCommand CreateDbCommand() => new CqlCommand { Connection = this };
    }

    public class CqlCommand : StubDb.ClosedCommand<CqlConnection>
    {
    }
}
