/*
 * Checks that the Apache Hive ADO.NET provider refuses on licence grounds before it makes any
 * network contact. Each test opens a loopback listener on a port the OS chooses and points a
 * connection string at it. It then asserts that the call under test throws ApacheHiveException
 * with the licence message: the runtime-key constructor in one test, each connection and command
 * entry point in the other. Finally it checks that no client ever queued a connection on the
 * listener.
 */
using System.Data.CData.ApacheHive;
using System.Net;
using System.Net.Sockets;
using Xunit;

namespace Licensing.Tests
{
    public class ProviderLicenceTests
    {
        // The connection string as 009's DataLoadInfo builds it for an apachehive1 source.
        private static string ConnectionString(int port)
        {
            return new ApacheHiveConnectionStringBuilder
            {
                Server = "127.0.0.1",
                Port = port.ToString(),
                Database = "default",
                ConnectionLifeTime = "0",
                Timeout = "5",
                TransportMode = "BINARY",
                UseSSL = false,
                SupportEnhancedSQL = true,
                User = "loader",
                Password = "secret"
            }.ConnectionString;
        }

        /// <summary>
        /// Only the fixed start of the message and the code/node-id marker are matched; whatever
        /// follows the marker is not compared.
        /// </summary>
        private static void AssertLicenceRefusal(ApacheHiveException ex)
        {
            Assert.StartsWith("Could not find a valid license for using CData ADO.NET Provider for Apache Hive 2019 on this system.", ex.Message);
            Assert.Contains("[code: G nodeid: ", ex.Message);
        }

        [Fact]
        public void RuntimeKeyConstructorRefusesBeforeAnyConnection()
        {
            // Port 0 lets the OS pick a free port. The listener never accepts, so any TCP
            // connection the provider made would remain queued on it.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                ApacheHiveException ex = Assert.Throws<ApacheHiveException>(() => new ApacheHiveConnection(ConnectionString(port), "YOUR_CDATA_RUNTIME_KEY"));
                AssertLicenceRefusal(ex);
                // Pending is false only when no connection reached the listener, which is what
                // shows the refusal came before any network use.
                Assert.False(listener.Pending());
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void EveryEntryOnConnectionWithoutKeyRefusesBeforeAnyConnection()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                using (ApacheHiveConnection cn = new ApacheHiveConnection(ConnectionString(port)))
                {
                    // Open, GetSchema with a collection name and GetSchema without one all run on
                    // the same unopened connection, and each must raise the licence error itself.
                    AssertLicenceRefusal(Assert.Throws<ApacheHiveException>(() => cn.Open()));
                    AssertLicenceRefusal(Assert.Throws<ApacheHiveException>(() => cn.GetSchema("Tables")));
                    AssertLicenceRefusal(Assert.Throws<ApacheHiveException>(() => cn.GetSchema()));
                }
                // A fresh connection is used for the command, so ExecuteReader is the first call
                // that could open it.
                using (ApacheHiveConnection cn = new ApacheHiveConnection(ConnectionString(port)))
                using (ApacheHiveCommand cmd = new ApacheHiveCommand("SELECT SchemaName from sys_schemas;", cn) { CommandTimeout = 5 })
                    AssertLicenceRefusal(Assert.Throws<ApacheHiveException>(() => cmd.ExecuteReader()));
                Assert.False(listener.Pending());
            }
            finally
            {
                // Stopping in finally frees the port even when an assertion has failed.
                listener.Stop();
            }
        }
    }
}
