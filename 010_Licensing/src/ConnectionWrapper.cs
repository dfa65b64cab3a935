/*
 * A thin facade that builds a RemotingConnection for a host and port. It forwards commands, data,
 * the data handler, server name and SSL protocol to it through the Cju interface.
 */
using System.Security.Cryptography.X509Certificates;
using EvdeFen.Relay;
using EvdeFen.Sql;

namespace Licensing
{
	internal class ConnectionWrapper
	{
		private Cju connection;

		private string host;

		private int port;

		public ConnectionWrapper(string hostName, int portNumber)
		{
			host = hostName;
			port = portNumber;
			connection = new RemotingConnection(hostName, portNumber);
		}

		public void Execute(int code, string first, string second, string third)
		{
			connection.SendCommand(code, first, second, third);
		}

		public void SetServerName(string serverName)
		{
			connection.SetServerName(serverName);
		}

		public void SetDataInHandler(CPz handler)
		{
			connection.SetDataInHandler(handler);
		}

		public void SendData(byte[] data)
		{
			connection.SendData(data);
		}

		public void SetSslProtocol(string protocol)
		{
			connection.SetSslProtocol(protocol);
		}

		public bool IsConnected()
		{
			bool connected = connection.IsConnected();
			return connected;
		}

		public void SetBlockingMode(bool enabled)
		{
			// This forwards to SetKeepAlive on the connection, which in RemotingConnection reaches
			// G, not the l call that its own SetBlockingMode uses.
			connection.SetKeepAlive(enabled);
		}

		public void Reset()
		{
			connection.Reset();
		}
	}
}
