/*
 * Wraps a NativeConnection with an expiry for pooling. Prepare resets the connection before it is
 * queued, Activate points it at a URL as it is queued, and Close tears it down.
 */
using System;

namespace Licensing
{
	internal class PooledConnection
	{
		private long expiry;

		private NativeConnection connection;

		public long GetExpiry()
		{
			long result = this.expiry;
			return result;
		}

		public bool IsReusable()
		{
			// Reusable only when both x() and c() return true.
			bool result = this.connection.x() && this.connection.c();
			return result;
		}

		public string GetKey()
		{
			string result = this.connection.e();
			return result;
		}

		public void Activate(string url)
		{
			this.SetTarget(url);
			this.connection.TS(url);
		}

		public void Prepare(long expiry)
		{
			// A negative expiry leaves the stored one unchanged, which lets a re-queue keep its
			// old deadline.
			bool check = expiry >= 0L;
			if (check)
			{
				this.expiry = expiry;
			}
			this.connection.F(null);
			this.connection.TO("ResetTransferredData");
			bool persistentAuth = false;
			for (int i = 0; i < this.connection.r(); i++)
			{
				string headerName = this.connection.V(i);
				// The header name must equal "Persistent-Auth" exactly, case included. If its
				// value matches "true", the option below is set after the reset calls f() and V().
				check = !headerName.Equals("Persistent-Auth");
				if (!check)
				{
					string headerValue = this.connection.c(i);
					persistentAuth = StringUtil2.e(headerValue, "true");
				}
			}
			this.connection.f();
			this.connection.V();
			check = persistentAuth;
			if (check)
			{
				this.connection.TO("PostDataAfterNegotiate=false");
			}
		}

		internal void Close()
		{
			this.connection.F(null);
			this.connection.U(false);
			this.connection.Dispose();
		}

		private void SetTarget(string url)
		{
			Uri uri = new Uri(url);
			this.connection.TY(uri.Host);
			this.connection.TQ(uri.Scheme);
		}
	}
}
