/*
 * Receives connection events. Every callback is empty except OnChunkReceived, which buffers data
 * from one direction into sink.
 */
namespace Licensing
{
	internal class TestResponseRecorder : ConnectionBase, IOutputSink
	{
		protected internal LogException lastException;

		protected internal BufferSink sink = new BufferSink();

		public void OnStatusReceived(int code, string message)
		{
		}

		public void OnProgress(string name, int value, string message)
		{
		}

		public void OnError(int code, string message)
		{
		}

		public void OnCompleted(int code)
		{
		}

		public void OnErrorDetail(int code, string message)
		{
		}

		public void OnRequestHeader(string name, string value)
		{
		}

		public void OnKerberosLog(int level, string message, string detail)
		{
		}

		public void OnReconnect(string url, bool[] cancel)
		{
		}

		public void OnCookieSet(string name, string value, string path, string domain, string expires, bool secure)
		{
		}

		public void OnBodyReceived(byte[] data, string contentType, string name, string fileName, bool[] cancel)
		{
		}

		public void OnHeaderRead(string line)
		{
		}

		public void OnStatusReceivedCode(int code)
		{
		}

		public void OnStatusLine(string version, int code, string description)
		{
		}

		public virtual void OnChunkReceived(int direction, long offset, int length, byte[] data)
		{
			// Only chunks with direction 1 are kept. The first LogException from sink.AQ is stored
			// and all later chunks are dropped, so the buffer stops at the last chunk written
			// before the failure.
			if (direction == 1 && this.lastException == null)
			{
				try
				{
					this.sink.AQ(data);
				}
				catch (LogException ex)
				{
					this.lastException = ex;
				}
			}
		}
	}
}
