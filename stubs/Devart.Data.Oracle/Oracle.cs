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

    public class OracleConnection : StubDb.ClosedConnection
    {
        public OracleConnection(string connectionString) : base(connectionString) { }
        public override string Database => new OracleConnectionStringBuilder { ConnectionString = ConnectionString }.ServiceName;
        public override string DataSource => new OracleConnectionStringBuilder { ConnectionString = ConnectionString }.Server;
        protected override Exception Unreachable()
        {
            var b = new OracleConnectionStringBuilder { ConnectionString = ConnectionString };
            return new OracleException("ORA-12541: " + StubDb.Reach.Why("Oracle", b.Server, b.Port));
        }
        protected override DbCommand CreateDbCommand() => new OracleCommand { Connection = this };
    }

    public class OracleCommand : StubDb.ClosedCommand<OracleConnection>
    {
        public OracleCommand() { }
        public OracleCommand(string commandText, OracleConnection connection) { CommandText = commandText; Connection = connection; }
        public new OracleDataReader ExecuteReader() => throw StubDb.ClosedConnection.NotOpen();
    }

    /// <summary>Reader type named by the callers; no instance exists, since no connection opens.</summary>
    public abstract class OracleDataReader : DbDataReader { }
}
