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
        public ICollection<string> GetKeyspaces() => throw _b.Unreachable();
        public ICollection<string> GetTables(string keyspace) => throw _b.Unreachable();
    }

    public class Cluster : IDisposable
    {
        internal Cluster(CassandraConnectionStringBuilder b) { Metadata = new Metadata(b); }
        public static Builder Builder() => new Builder();
        public Metadata Metadata { get; }
        public void Dispose() { }
    }
}

namespace Cassandra.Data
{
    public class CqlConnection : DbConnection
    {
        private ConnectionState _state = ConnectionState.Closed;
        public CqlConnection() { }
        public CqlConnection(string connectionString) { ConnectionString = connectionString; }
        public override string ConnectionString { get; set; }
        public override string Database => new CassandraConnectionStringBuilder { ConnectionString = ConnectionString }.DefaultKeyspace;
        public override string DataSource => ConnectionString;
        public override string ServerVersion => throw new InvalidOperationException("Connection is not open.");
        public override ConnectionState State => _state;
        public override void ChangeDatabase(string databaseName) => throw new InvalidOperationException("Connection is not open.");
        public override void Close() { _state = ConnectionState.Closed; }
        public override void Open() => throw new CassandraConnectionStringBuilder { ConnectionString = ConnectionString }.Unreachable();
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new InvalidOperationException("Connection is not open.");
        protected override DbCommand CreateDbCommand() => new CqlCommand { Connection = this };
    }

    public class CqlCommand : DbCommand
    {
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbParameterCollection DbParameterCollection => throw new NotSupportedException();
        protected override DbTransaction DbTransaction { get; set; }
        public override void Cancel() { }
        public override void Prepare() { }
        private void NotOpen() => throw new InvalidOperationException("Connection is not open.");
        public override int ExecuteNonQuery() { NotOpen(); return 0; }
        public override object ExecuteScalar() { NotOpen(); return null; }
        protected override DbParameter CreateDbParameter() => throw new NotSupportedException();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { NotOpen(); return null; }
    }
}
