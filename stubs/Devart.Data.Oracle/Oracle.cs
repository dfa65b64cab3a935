// A stand-in for the Devart Oracle ADO.NET driver (not the real library). No Oracle package is served
// and no Oracle server runs here: only the members the data loader calls exist, and opening a
// connection fails with OracleException saying the server cannot be reached.
using System;
using System.Data;
using System.Data.Common;

namespace Devart.Data.Oracle
{
    public enum OracleConnectMode { Default, SYSDBA, SYSOPER }

    public class OracleConnectionStringBuilder : DbConnectionStringBuilder
    {
        private T Get<T>(string key, T def) { object v; return TryGetValue(key, out v) ? (T)Convert.ChangeType(v, typeof(T)) : def; }
        public string Server { get => Get("Server", ""); set => this["Server"] = value; }
        public int Port { get => Get("Port", 1521); set => this["Port"] = value; }
        public string UserId { get => Get("User Id", ""); set => this["User Id"] = value; }
        public string Password { get => Get("Password", ""); set => this["Password"] = value; }
        public int ConnectionTimeout { get => Get("Connection Timeout", 15); set => this["Connection Timeout"] = value; }
        public bool Direct { get => Get("Direct", false); set => this["Direct"] = value; }
        public string ServiceName { get => Get("Service Name", ""); set => this["Service Name"] = value; }
        public string Sid { get => Get("SID", ""); set => this["SID"] = value; }
        public OracleConnectMode ConnectMode
        {
            get { object v; return TryGetValue("Connect Mode", out v) ? (OracleConnectMode)Enum.Parse(typeof(OracleConnectMode), v.ToString()) : OracleConnectMode.Default; }
            set => this["Connect Mode"] = value.ToString();
        }
    }

    public class OracleException : DbException
    {
        public OracleException(string message) : base(message) { }
    }

    public class OracleConnection : DbConnection
    {
        private ConnectionState _state = ConnectionState.Closed;
        public OracleConnection() { }
        public OracleConnection(string connectionString) { ConnectionString = connectionString; }
        public override string ConnectionString { get; set; }
        public override string Database => new OracleConnectionStringBuilder { ConnectionString = ConnectionString }.ServiceName;
        public override string DataSource => new OracleConnectionStringBuilder { ConnectionString = ConnectionString }.Server;
        public override string ServerVersion => throw new InvalidOperationException("Connection is not open.");
        public override ConnectionState State => _state;
        public override void ChangeDatabase(string databaseName) => throw new InvalidOperationException("Connection is not open.");
        public override void Close() { _state = ConnectionState.Closed; }
        public override void Open()
        {
            var b = new OracleConnectionStringBuilder { ConnectionString = ConnectionString };
            throw new OracleException("ORA-12541: " + StubDbOracle.Reach.Why("Oracle", b.Server, b.Port));
        }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new InvalidOperationException("Connection is not open.");
        protected override DbCommand CreateDbCommand() => new OracleCommand { Connection = this };
    }

    public class OracleCommand : DbCommand
    {
        public OracleCommand() { }
        public OracleCommand(string commandText, OracleConnection connection) { CommandText = commandText; Connection = connection; }
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OracleConnection Connection { get; set; }
        protected override DbConnection DbConnection { get => Connection; set => Connection = (OracleConnection)value; }
        protected override DbParameterCollection DbParameterCollection => throw new NotSupportedException();
        protected override DbTransaction DbTransaction { get; set; }
        public override void Cancel() { }
        public override void Prepare() { }
        private void NotOpen() => throw new InvalidOperationException("Connection is not open.");
        public override int ExecuteNonQuery() { NotOpen(); return 0; }
        public override object ExecuteScalar() { NotOpen(); return null; }
        public new OracleDataReader ExecuteReader() { NotOpen(); return null; }
        protected override DbParameter CreateDbParameter() => throw new NotSupportedException();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) { NotOpen(); return null; }
    }

    /// <summary>Reader type named by the callers; no instance exists, since no connection opens.</summary>
    public abstract class OracleDataReader : DbDataReader { }
}
