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

        private static void AssertLicenceRefusal(ApacheHiveException ex)
        {
            Assert.StartsWith("Could not find a valid license for using CData ADO.NET Provider for Apache Hive 2019 on this system.", ex.Message);
            Assert.Contains("[code: G nodeid: ", ex.Message);
        }

        [Fact]
        public void RuntimeKeyConstructorRefusesBeforeAnyConnection()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                ApacheHiveException ex = Assert.Throws<ApacheHiveException>(() => new ApacheHiveConnection(ConnectionString(port), "YOUR_CDATA_RUNTIME_KEY"));
                AssertLicenceRefusal(ex);
                Assert.False(listener.Pending());
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void CommandOnConnectionWithoutKeyRefusesBeforeAnyConnection()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                using (ApacheHiveConnection cn = new ApacheHiveConnection(ConnectionString(port)))
                using (ApacheHiveCommand cmd = new ApacheHiveCommand("SELECT SchemaName from sys_schemas;", cn) { CommandTimeout = 5 })
                {
                    ApacheHiveException ex = Assert.Throws<ApacheHiveException>(() => cmd.ExecuteReader());
                    AssertLicenceRefusal(ex);
                }
                Assert.False(listener.Pending());
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void ConnectionStringRoundTripsTheDataLoaderSettings()
        {
            ApacheHiveConnectionStringBuilder built = new ApacheHiveConnectionStringBuilder
            {
                Server = "hive.local",
                Port = "10001",
                Database = "sales",
                ConnectionLifeTime = "30",
                Timeout = "45",
                TransportMode = "HTTP",
                UseSSL = true,
                SupportEnhancedSQL = false,
                User = "loader",
                Password = "p;w=\"x'",
                SSLServerCert = "C:\\certs\\hive.cer"
            };

            ApacheHiveConnectionStringBuilder read = new ApacheHiveConnectionStringBuilder(built.ConnectionString);

            Assert.Equal("hive.local", read.Server);
            Assert.Equal("10001", read.Port);
            Assert.Equal("sales", read.Database);
            Assert.Equal("30", read.ConnectionLifeTime);
            Assert.Equal("45", read.Timeout);
            Assert.Equal("HTTP", read.TransportMode);
            Assert.True(read.UseSSL);
            Assert.False(read.SupportEnhancedSQL);
            Assert.Equal("loader", read.User);
            Assert.Equal("p;w=\"x'", read.Password);
            Assert.Equal("C:\\certs\\hive.cer", read.SSLServerCert);
        }
    }
}
