/*
 * Wraps a k instance behind the Cju and IFormatSink interfaces. The constructor creates it with
 * this object as its argument and passes it the host, port and settings strings; most public
 * methods forward a single call to it. The On* methods record events through an optional logger,
 * skipping every log call while it is null. OnDataIn routes received bytes to either a registered
 * handler or a data sink. Logger, handler, sink and server name are plain fields that their
 * setters can replace at any time.
 */
using System;
using System.Net.Sockets;
using System.Threading;
using System.IO.Compression;
using System.Security.Cryptography.X509Certificates;
using EvdeFen.Relay;

namespace Licensing
{
	internal sealed class RemotingConnection : IFormatSink, Cju
	{
		private string serverName;

		private int receiveBufferSize;

		private int receivedCount;

		private CPz dataInHandler;

		private Cjo dataSink;

		private string connectionLabel;

		private IFormatSink eventSink;

		private readonly k connection;

		private EvdeFen.Sql.ILogger logger = null;

		public RemotingConnection(string host, int port)
		{
			connection = new k(this);
			connection.M("MaxLineLength=" + 4096);
			// A host containing a colon counts as an IPv6 literal: "::1" sends UseIPv6=true, while
			// "localhost" or a null host sends UseIPv6=false.
			bool notIPv6 = host == null || !(host.IndexOf(":") > -1);
			if (!notIPv6)
			{
				connection.M("UseIPv6=true");
			}
			else
			{
				connection.M("UseIPv6=false");
			}
			connection.l(false);
			connection.N(host);
			connection.j(port);
			connection.I("NONE");
			receiveBufferSize = 40960;
			receivedCount = 0;
			// This is the log tag until SetConnectionLabel supplies another.
			connectionLabel = "ClientPort";
		}

		public string Configure(string setting)
		{
			string result = connection.M(setting);
			return result;
		}

		public void SetBlockingMode(bool enabled)
		{
			connection.l(enabled);
		}

		public void SetTimeout(int timeout)
		{
			connection.C(timeout);
		}

		public void SendCommand(int code, string first, string second, string third)
		{
			connection.B(code, first, second, third);
		}

		public void SetServerName(string name)
		{
			serverName = name;
		}

		public void SetLogger(EvdeFen.Sql.ILogger value)
		{
			this.logger = value;
		}

		public void SetConnectionLabel(string label)
		{
			bool isNull = label == null;
			// A null label keeps the current tag; otherwise "db1" becomes "[Connection: db1]".
			if (!isNull)
			{
				connectionLabel = "[Connection: " + label + "]";
			}
		}

		public void SetDataInHandler(CPz handler)
		{
			dataInHandler = handler;
		}

		public void SetDataSink(Cjo sink)
		{
			dataSink = sink;
		}

		public void SendData(byte[] data)
		{
			// Writes three level-3 entries, the last with the raw bytes, before o is called; with
			// a logger set, a null array throws at data.Length.
			bool noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(3, connectionLabel, "Send Begin.");
				this.logger.Log(3, connectionLabel, "Send Data Length: " + data.Length);
				this.logger.Log(3, connectionLabel, data);
			}
			connection.o(data);
			noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(3, connectionLabel, "Send End.");
			}
		}

		public void SetSslProtocol(string protocol)
		{
			connection.I(protocol);
		}

		public void SetDatabase(string database)
		{
			connection.h(database);
		}

		public void SetReadTimeout(int timeout)
		{
			connection.b(timeout);
		}

		public void SetUser(string user)
		{
			connection.E(user);
		}

		public void SetPassword(string password)
		{
			connection.U(password);
		}

		public void SetBufferLimit(int limit)
		{
			connection.abp(limit);
		}

		public bool IsConnected()
		{
			bool connected = connection.S();
			return connected;
		}

		public void SetKeepAlive(bool enabled)
		{
			connection.G(enabled);
		}

		public void Reset()
		{
			connection.V();
		}

		public int GetStatus()
		{
			int status = connection.n();
			return status;
		}

		public void Flush()
		{
			connection.t();
		}

		public void NotifyWaiters()
		{
			// Monitor.PulseAll requires the caller to hold the lock on the connection object,
			// otherwise it throws SynchronizationLockException.
			System.Threading.Monitor.PulseAll(connection);
		}

		public void Connect(string host)
		{
			connection.N(host);
		}

		public void SetPort(int port)
		{
			connection.j(port);
		}

		public void Drain()
		{
			connection.abp();
		}

		public void Idle()
		{
		}

		public int GetQueueLength()
		{
			int length = connection.q();
			return length;
		}

		public void Close()
		{
			connection.Dispose();
		}

		public string GetLocalAddress()
		{
			string address = connection.L();
			return address;
		}

		public void ReadBytes(byte[] buffer, int offset, int count)
		{
			connection.Y(buffer, offset, count);
		}

		public void OnConnected(int statusCode, string description)
		{
			bool noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(2, connectionLabel, "Connected");
				this.logger.Log(3, connectionLabel, "StatusCode: " + statusCode);
				this.logger.Log(3, connectionLabel, "Description: " + description);
			}
		}

		public void OnServerAuthentication(byte[] certificate, string subject, string issuer, string status, bool[] accept)
		{
			bool noLogger;
			try
			{
				// accept[0] brings the incoming verdict, with serverName from SetServerName, into
				// the validator and is overwritten with its result. A LogException leaves the
				// incoming verdict in place and is logged; other exceptions propagate.
				accept[0] = CertificateValidator.ValidateCertificate(serverName, null, certificate, accept[0]);
			}
			catch (LogException ex)
			{
				noLogger = this.logger == null;
				if (!noLogger)
				{
					this.logger.Log(0, connectionLabel, ExceptionText.e(ex));
				}
			}
			noLogger = this.logger == null;
			if (!noLogger)
			{
				// These entries come after validation, so Accept shows the final verdict.
				this.logger.Log(2, connectionLabel, "SSLServerAuthentication");
				this.logger.Log(3, connectionLabel, "CertEncoded: ");
				this.logger.Log(3, connectionLabel, certificate);
				this.logger.Log(3, connectionLabel, "Subject: " + subject);
				this.logger.Log(3, connectionLabel, "Issuer: " + issuer);
				this.logger.Log(3, connectionLabel, "Status: " + status);
				this.logger.Log(3, connectionLabel, "Accept: " + (accept[0] ? "true" : "false"));
			}
		}

		public void OnDataIn(byte[] data, bool endOfLine)
		{
			// A null array is logged as length 0. When a data sink is set, the value from w
			// replaces this length for the log and the sink.
			int length = data == null ? 0 : data.Length;
			bool noTarget = dataSink == null;
			if (!noTarget)
			{
				length = connection.w();
			}
			noTarget = this.logger == null;
			if (!noTarget)
			{
				this.logger.Log(3, connectionLabel, "DataIn, Length: " + length);
				this.logger.Log(4, connectionLabel, data, 0, length);
			}
			// The handler takes priority, so the sink gets nothing while a handler is set.
			// Exceptions from either target are caught and logged, or dropped with no logger, so
			// they never reach the caller of OnDataIn.
			if (dataInHandler != null)
			{
				try
				{
					dataInHandler.RI(data);
				}
				catch (Exception ex)
				{
					if (this.logger != null)
					{
						this.logger.Log(0, connectionLabel, "Error: FireDataIn " + RemotingMessages.GetExceptionMessage(ex));
					}
				}
			}
			else if (dataSink != null)
			{
				try
				{
					dataSink.L(data, 0, connection.w());
				}
				catch (Exception ex)
				{
					if (this.logger != null)
					{
						this.logger.Log(0, connectionLabel, "Error: FireDataIn " + RemotingMessages.GetExceptionMessage(ex));
					}
				}
			}
		}

		public void OnConnectionStatus(string connectionEvent, int statusCode, string description)
		{
			bool noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(2, connectionLabel, "ConnectionStatus");
				this.logger.Log(3, connectionLabel, "ConnectionEvent: " + connectionEvent);
				this.logger.Log(3, connectionLabel, "StatusCode: " + statusCode);
				this.logger.Log(3, connectionLabel, "Description: " + description);
			}
		}

		public void OnDisconnected(int statusCode, string description)
		{
			bool isNull;
			try
			{
				// The event sink is told first, and its exceptions are caught so the Disconnected
				// entries are still written.
				isNull = eventSink == null;
				if (!isNull)
				{
					eventSink.OnDisconnected(statusCode, description);
				}
			}
			catch (Exception ex)
			{
				isNull = this.logger == null;
				if (!isNull)
				{
					this.logger.Log(0, connectionLabel, "Error: FireDisconnected " + RemotingMessages.GetExceptionMessage(ex));
				}
			}
			isNull = this.logger == null;
			if (!isNull)
			{
				this.logger.Log(2, connectionLabel, "Disconnected");
				this.logger.Log(3, connectionLabel, "StatusCode: " + statusCode);
				this.logger.Log(3, connectionLabel, "Description: " + description);
			}
		}

		public void OnError(int errorCode, string description)
		{
			bool noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(3, connectionLabel, "ErrorCode: " + errorCode);
				this.logger.Log(3, connectionLabel, "Description: " + description);
			}
		}

		public void OnReady()
		{
		}

		public void OnSslStatus(string message)
		{
			bool noLogger = this.logger == null;
			if (!noLogger)
			{
				this.logger.Log(2, connectionLabel, "SSLStatus");
				this.logger.Log(3, connectionLabel, "Message: " + message);
			}
		}
	}
}
