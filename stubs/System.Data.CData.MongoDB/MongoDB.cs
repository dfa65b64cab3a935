// A stand-in for the CData MongoDB ADO.NET provider (not the real library). No package is served and no
// MongoDB server runs here: only the members the data loader calls exist, and opening a connection fails
// with MongoDBException saying the server cannot be reached.
using System;
using System.Data;
using System.Data.Common;

namespace System.Data.CData.MongoDB
{
    public class MongoDBConnectionStringBuilder : DbConnectionStringBuilder
    {
        private string S(string k) { object v; return TryGetValue(k, out v) ? Convert.ToString(v) : null; }
        private bool B(string k) { object v; return TryGetValue(k, out v) && Convert.ToBoolean(v); }
        private int I(string k) { object v; return TryGetValue(k, out v) ? Convert.ToInt32(v) : 0; }
        public string Server { get => S("Server"); set => this["Server"] = value; }
        public string Port { get => S("Port"); set => this["Port"] = value; }
        public string User { get => S("User"); set => this["User"] = value; }
        public string Password { get => S("Password"); set => this["Password"] = value; }
        public string AuthDatabase { get => S("Auth Database"); set => this["Auth Database"] = value; }
        public string Database { get => S("Database"); set => this["Database"] = value; }
        public int Timeout { get => I("Timeout"); set => this["Timeout"] = value; }
        public bool UseSSL { get => B("Use SSL"); set => this["Use SSL"] = value; }
        public bool SlaveOK { get => B("Slave OK"); set => this["Slave OK"] = value; }
        public string FlattenArrays { get => S("Flatten Arrays"); set => this["Flatten Arrays"] = value; }
        public bool FlattenObjects { get => B("Flatten Objects"); set => this["Flatten Objects"] = value; }
        public bool Readonly { get => B("Readonly"); set => this["Readonly"] = value; }
        public string AuthMechanism { get => S("Auth Mechanism"); set => this["Auth Mechanism"] = value; }
        public bool NoCursorTimeout { get => B("No Cursor Timeout"); set => this["No Cursor Timeout"] = value; }
        public string Other { get => S("Other"); set => this["Other"] = value; }
        public int RowScanDepth { get => I("Row Scan Depth"); set => this["Row Scan Depth"] = value; }
        public string ReadPreference { get => S("Read Preference"); set => this["Read Preference"] = value; }
        public string FirewallType { get => S("Firewall Type"); set => this["Firewall Type"] = value; }
        public string FirewallServer { get => S("Firewall Server"); set => this["Firewall Server"] = value; }
        public int FirewallPort { get => I("Firewall Port"); set => this["Firewall Port"] = value; }
        public string FirewallUser { get => S("Firewall User"); set => this["Firewall User"] = value; }
        public string FirewallPassword { get => S("Firewall Password"); set => this["Firewall Password"] = value; }
        public string SSLServerCert { get => S("SSL Server Cert"); set => this["SSL Server Cert"] = value; }
        public string SSLClientCert { get => S("SSL Client Cert"); set => this["SSL Client Cert"] = value; }
        public string SSLClientCertPassword { get => S("SSL Client Cert Password"); set => this["SSL Client Cert Password"] = value; }
        public string SSLClientCertSubject { get => S("SSL Client Cert Subject"); set => this["SSL Client Cert Subject"] = value; }
        public string SSLClientCertType { get => S("SSL Client Cert Type"); set => this["SSL Client Cert Type"] = value; }
    }

    public class MongoDBException : DbException
    {
        public MongoDBException(string message) : base(message) { }
    }

    public class MongoDBConnection : StubDb.ClosedConnection
    {
        public MongoDBConnection(string connectionString) : base(connectionString) { }
        public override string Database => new MongoDBConnectionStringBuilder { ConnectionString = ConnectionString }.Database;
        public override string DataSource => new MongoDBConnectionStringBuilder { ConnectionString = ConnectionString }.Server;
        /// <summary>
        /// Unlike the real provider, no connection ever opens. Open always throws this
        /// MongoDBException after a TCP probe of up to five seconds. Even when a server answers,
        /// the message only says this driver cannot speak the MongoDB protocol.
        /// </summary>
        protected override Exception Unreachable()
        {
            var b = new MongoDBConnectionStringBuilder { ConnectionString = ConnectionString };
            int port; if (!int.TryParse(b.Port, out port) || port == 0) port = 27017;
            return new MongoDBException(StubDb.Reach.Why("MongoDB", b.Server, port));
        }
        /// <summary>
        /// GetSchema throws "Connection is not open." in every case, whereas the real provider
        /// returns schema data once connected.
        /// </summary>
        public override DataTable GetSchema(string collectionName) => throw StubDb.ClosedConnection.NotOpen();
        protected override DbCommand CreateDbCommand() => new MongoDBCommand(null, this);
    }

    public class MongoDBCommand : StubDb.ClosedCommand<MongoDBConnection>
    {
        public MongoDBCommand(string commandText, MongoDBConnection connection) { CommandText = commandText; Connection = connection; }
        /// <summary>
        /// ExecuteReader always throws, so no MongoDBDataReader is ever returned.
        /// </summary>
        public new MongoDBDataReader ExecuteReader() => throw StubDb.ClosedConnection.NotOpen();
    }

    /// <summary>Reader type named by the callers; no instance exists, since no connection opens.</summary>
    public abstract class MongoDBDataReader : DbDataReader { }
}
