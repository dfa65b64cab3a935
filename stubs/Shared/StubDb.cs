// A stand-in for the shared ADO.NET plumbing of the driver stand-ins (not a real library), linked into
// the Cassandra, Devart.Data.Oracle and System.Data.CData.MongoDB stand-ins: a connection that never
// opens (Open reports why no server of the driver's kind can be reached) and its command.
using System;
using System.Data;
using System.Data.Common;
using System.Net.Sockets;

namespace StubDb
{
    internal static class Reach
    {
        // Tries a TCP connect to host:port; returns the reason the driver cannot talk to a server there.
        public static string Why(string kind, string host, int port)
        {
            if (string.IsNullOrEmpty(host)) host = "localhost";
            try
            {
                using (var c = new TcpClient())
                {
                    if (!c.ConnectAsync(host, port).Wait(5000)) return $"No {kind} server can be reached at {host}:{port} (timed out).";
                }
            }
            catch (Exception e)
            {
                return $"No {kind} server can be reached at {host}:{port}: {(e.InnerException ?? e).Message}";
            }
            return $"A server answers at {host}:{port}, but this stand-in driver cannot speak the {kind} protocol.";
        }
    }

    /// <summary>A connection that cannot open: Open throws the driver's own error from Unreachable.</summary>
    public abstract class ClosedConnection : DbConnection
    {
        protected ClosedConnection(string connectionString) { ConnectionString = connectionString; }
        public override string ConnectionString { get; set; }
        public override string ServerVersion => throw NotOpen();
        public override ConnectionState State => ConnectionState.Closed;
        public override void ChangeDatabase(string databaseName) => throw NotOpen();
        public override void Close() { }
        public override void Open() => throw Unreachable();
        protected abstract Exception Unreachable();
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw NotOpen();
        internal static InvalidOperationException NotOpen() => new InvalidOperationException("Connection is not open.");
    }

    /// <summary>A command on a ClosedConnection: running it fails, as its connection is never open.</summary>
    public abstract class ClosedCommand<TConnection> : DbCommand where TConnection : DbConnection
    {
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new TConnection Connection { get; set; }
        protected override DbConnection DbConnection { get => Connection; set => Connection = (TConnection)value; }
        protected override DbParameterCollection DbParameterCollection => throw new NotSupportedException();
        protected override DbTransaction DbTransaction { get; set; }
        public override void Cancel() { }
        public override void Prepare() { }
        public override int ExecuteNonQuery() => throw ClosedConnection.NotOpen();
        public override object ExecuteScalar() => throw ClosedConnection.NotOpen();
        protected override DbParameter CreateDbParameter() => throw new NotSupportedException();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => throw ClosedConnection.NotOpen();
    }
}
