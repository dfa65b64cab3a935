/*
 * Carries Thrift messages over HTTP POST with keep-alive and the application/x-thrift content and
 * accept types. Write hands bytes to requestBuffer. Flush posts requestBuffer.K() as one request
 * body, requires status 200, and builds responseStream from the response bytes, which later Read
 * calls take from. Read fails until a Flush has succeeded, and each Flush replaces the previous
 * response. Close drops the response and resets the client; Open and SetBuffered do nothing.
 * Failures in the constructor, Read and Flush are rethrown as jBX carrying the original message.
 */
using EvdeFen.Sql;
using System;
using System.IO;
using System.Net;

namespace Licensing {
	/// <summary>
	/// HTTP transport implementation
	/// </summary>
	internal class HttpTransport : ITransport {
		private readonly HttpTestClient client;
		private readonly MemoryOutput requestBuffer = new MemoryOutput();

		private ByteSink responseStream = null;
		private bool authConfigured = false;
		private string logFile = null;
		private int verbosity = 0;
    /// <summary>
    /// Constructor
    /// </summary>
    /// <param name="url"></param>
    /// <param name="properties"></param>
    /// <param name="name"></param>
		public HttpTransport(string url, IPropertyBag properties, string name) {
			try {
				client = new HttpTestClient(properties, name);
				client.SetKeepAlive(true);
				if (!ExpressionUtil.qV(url)) {
					client.SetUrl(url);
				}
				client.SetContentTypeValue("application/x-thrift");
				client.SetAcceptType("application/x-thrift");
				if (!(ExpressionUtil.qV(properties.OH("")) && ExpressionUtil.qV(properties.OH("")))) {
					authConfigured = true;
				}
				// verbosity is parsed by ExpressionUtil.qq with 0 as its second argument; request
				// and response tracing happens only at 4 or more, and only when logfile is set.
				logFile = properties.OH("logfile");
				verbosity = ExpressionUtil.qq(properties.OH("verbosity"), 0);
			} catch (Exception e) {
				throw new jBX(e.Message);
			}
		}

		public override void Open() {
		}

		public override void Close() {
			if (null != responseStream) {
				try {
					responseStream.Om();
				} catch (IOException) {
				}
				responseStream = null;
			}
			client.Reset();
		}

    /// <summary>
    /// IsOpen
    /// </summary>
		public override bool IsOpen {
			// IsOpen always returns false, so ResultSetBase.Close never calls CloseOperation when
			// it is given this transport.
			get {
				bool b = false;
				return b;
			}
		}

    /// <summary>
    /// Read
    /// </summary>
    /// <param name="bytes"></param>
    /// <param name="offset"></param>
    /// <param name="count"></param>
    /// <returns></returns>
		public override int Read(byte[] bytes, int offset, int count) {
			// A -1 result is turned into an exception instead of being returned, so callers never
			// see end of data as a count.
			if (responseStream == null) {
				throw new jBX("Response buffer is empty, no request.");
			}
			try {
				int read = responseStream.Df(bytes, offset, count);
				if (read == -1) {
					throw new jBX("No more data available.");
				}
				return read;
			} catch (IOException e) {
				throw new jBX(e.Message);
			}
		}

    /// <summary>
    /// Write
    /// </summary>
    /// <param name="bytes"></param>
    /// <param name="offset"></param>
    /// <param name="count"></param>
		public override void Write(byte[] bytes, int offset, int count) {
			this.requestBuffer.Dv(bytes, offset, count);
		}

		public override void Flush() {
			if (null == client) {
				throw new jBX("Null HttpClient, aborting.");
			}

			try {
				byte[] b = requestBuffer.K();
				requestBuffer.p();
				client.SetPostBytes(b);
				client.PostAndGetText();

				// Logging runs before the status check, so non-200 exchanges are still traced.
				if (verbosity >= 4) {
					LogMessage("Request Data", b, true);
					LogMessage("Response Data", client.GetResponseBytes(), true);
				}

				int c = client.GetStatusCode();
				// Only 200 is accepted; any other code, including other 2xx codes, throws, and the
				// catch below rewraps it as jBX.
				if (c != (int)HttpStatusCode.OK) {
					throw new jBX("HTTP Response code: " + c);
				}

				responseStream = new PIz(client.GetResponseBytes());
			} catch (Exception e) {
				throw new jBX(e.Message);
			} finally {
				// After every Flush, whether it succeeded or failed, the client is reset if
				// IsConnected is true; responseStream has already been built by then.
				if (client.IsConnected()) {
					client.Reset();
				}
			}
		}

		protected override void SetBuffered(bool buffered) {
		}

    /// <summary>
    /// Trace
    /// </summary>
    /// <param name="type"></param>
    /// <param name="reqRes"></param>
    /// <param name="isText"></param>
		protected internal void LogMessage(string type, byte[] reqRes, bool isText) {
			try {
				// Every exception from logging is caught, so tracing cannot make a request fail.
				if (verbosity >= 4 && !ExpressionUtil.qV(logFile)) {
					LogWriter writer = LogWriter.Find(logFile);
					writer.WriteEntry(4, "[" + type + "]: " + (isText ? (object)ExpressionUtil.ht(reqRes) : reqRes), (string[])null, false);
				}
			} catch (Exception) {
			}
		}
	}
}
