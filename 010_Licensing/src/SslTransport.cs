/*
 * Carries bytes over a ConnectionWrapper connection that Open configures from the property bag.
 * Outgoing bytes collect in writeBuffer and go out in one SendData call on Flush. Incoming data is
 * pushed by the connection through AppendReadData into readBuffer, and Read waits on syncRoot for
 * it until the timeout passes. LogException from the connection layer is rethrown as
 * TransportException.
 */
using System;

namespace Licensing
{
	internal class SslTransport : ITransport, IDataInHandler
	{
		private ConnectionWrapper connection;

		private int timeout;

		private BufferSink writeBuffer;

		private BufferSink readBuffer;

		private int port;

		private string host;

		private IPropertyBag properties;

		/// <summary>
		/// Lock guarding readBuffer between AppendReadData and Read, and the monitor that Read
		/// waits on.
		/// </summary>
		private object syncRoot = new object();

		public SslTransport(string host, int port, IPropertyBag properties)
		{
			this.host = host;
			this.port = port;
			this.properties = properties;
		}

		public override void Open()
		{
			try
			{
				writeBuffer = new BufferSink();
				readBuffer = new BufferSink();
				connection = new ConnectionWrapper(host, port);
				// Registering this object as the handler is what routes incoming data into
				// AppendReadData.
				connection.SetDataInHandler(this);
				string sslCert = properties.GetProperty("SSLCert");
				string clientCert = properties.GetProperty("SSLClientCert");
				string clientCertSubject = properties.GetProperty("SSLClientCertSubject");
				string subject = properties.GetProperty("SSLClientCertSubject");
				// The Timeout property is in seconds, with a default of 30, and is stored in
				// milliseconds: "10" gives 10000.
				timeout = ExpressionUtil.ParseInt(properties.GetProperty("Timeout"), 30) * 1000;
				int certType = ExpressionUtil.ParseCertType(properties.GetProperty("SSLClientCertType"));
				connection.SetServerName(sslCert);
				// A client certificate is set up only when SSLClientCert is non-empty.
				if (!ExpressionUtil.IsNullOrEmpty(clientCert))
				{
					connection.Execute(certType, clientCert, subject, clientCertSubject);
				}
				connection.SetSslProtocol("AUTOMATIC");
				connection.SetBlockingMode(true);
			}
			catch (LogException ex)
			{
				throw new TransportException(ExpressionUtil.GetMessage(ex));
			}
		}

		public override void Close()
		{
			connection.Reset();
		}

		public override int Read(byte[] buffer, int offset, int length)
		{
			int available = readBuffer.Count();
			// The deadline is now plus timeout. The loop rechecks every 20 ms, or sooner when
			// AppendReadData pulses.
			long deadline = timeout + ArrayCopier.CurrentTimeMillis();
			while (available == 0 && deadline > ArrayCopier.CurrentTimeMillis())
			{
				lock (syncRoot)
				{
					System.Threading.Monitor.Wait(syncRoot, 20);
					available = readBuffer.Count();
				}
			}
			lock (syncRoot)
			{
				// If the timeout passes with no data, count is 0 and Read returns 0. Data appended
				// after available was taken stays in readBuffer for the next call.
				int count = ((available <= length) ? available : length);
				byte[] array = readBuffer.GetRange(0, count);
				ArrayCopier.Copy(array, 0, buffer, offset, count);
				readBuffer.RemoveRange(0, count);
				return count;
			}
		}

		public override void Write(byte[] buffer, int offset, int length)
		{
			try
			{
				writeBuffer.Write(buffer, offset, length);
			}
			catch (LogException ex)
			{
				throw new TransportException(ExpressionUtil.GetMessage(ex));
			}
		}

		public override void Flush()
		{
			try
			{
				byte[] array = writeBuffer.ToArray();
				connection.SendData(array);
				// The buffer is cleared only after SendData succeeds. On a LogException the bytes
				// stay for a later Flush.
				writeBuffer.Clear();
			}
			catch (LogException ex)
			{
				throw new TransportException(ExpressionUtil.GetMessage(ex));
			}
		}

		public bool AppendReadData(byte[] data)
		{
			lock (syncRoot)
			{
				readBuffer.AddRange(data);
				// Wakes a Read that is blocked in Monitor.Wait.
				System.Threading.Monitor.Pulse(syncRoot);
				return true;
			}
		}

		public override bool IsOpen()
		{
			return connection != null && connection.IsConnected();
		}

		protected override void Dispose(bool disposing)
		{
			Close();
		}
	}
}
