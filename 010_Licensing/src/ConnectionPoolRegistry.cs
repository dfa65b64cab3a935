/*
 * A process-wide registry of connection pools with a background sweep. The static constructor
 * fixes the timing values and starts a Timer that calls OnCleanupTimer on the single instance
 * every 2000 ms. Each sweep holds syncRoot and recycles idle connections in every registered pool.
 * BuildPoolKey derives the key that pools and connections are matched by.
 */
using System;
using System.Threading;

namespace Licensing
{
	internal class ConnectionPoolRegistry
	{
		private static readonly int cleanupInterval;

		private static readonly int waitTimeout;

		private static long idleTimeout;

		private static ConnectionPoolRegistry instance;

		private static object instanceLock;

		private readonly object syncRoot = new object();

		private RenameMap<string, ConnectionPool> pools = new RenameMap<string, ConnectionPool>();

		private static System.Threading.Timer cleanupTimer;

		private static int poolCount;

		static ConnectionPoolRegistry()
		{
			cleanupInterval = 2000;
			waitTimeout = 1000;
			idleTimeout = 180000L;
			// instanceLock must be assigned before the timer line, because that line calls
			// GetInstance, which locks on it.
			ConnectionPoolRegistry.instanceLock = new object();
			poolCount = 0;
			ConnectionPoolRegistry.cleanupTimer = new System.Threading.Timer(new System.Threading.TimerCallback(ConnectionPoolRegistry.GetInstance().OnCleanupTimer), null, cleanupInterval, cleanupInterval);
		}

		private ConnectionPoolRegistry()
		{
		}

		public static string BuildPoolKey(string url, string authScheme, string credentials, string connectionSettings)
		{
			CharBuffer builder = new CharBuffer();
			builder.cw("U>");
			System.Uri uri = new System.Uri(url);
			builder.cw(uri.Scheme).cw("://").cw(uri.Host).cw(":").cw(uri.Port);
			if (authScheme != null && authScheme.Length > 0)
			{
				builder.cw("&A>").cw(authScheme);
			}
			if (credentials != null && credentials.Length > 0)
			{
				builder.cw("&C>").cw(credentials.GetHashCode() + "");
			}
			if (connectionSettings != null && connectionSettings.Length > 0)
			{
				builder.cw("&CS>").cw(connectionSettings.GetHashCode() + "");
			}
			return builder.ToString();
		}

		public static ConnectionPoolRegistry GetInstance()
		{
			// The unlocked test skips the lock once the instance exists, and the second test under
			// the lock keeps two threads from both creating it.
			if (null == ConnectionPoolRegistry.instance)
			{
				bool lockTaken = false;
				object lockObject = null;
				try
				{
					System.Threading.Monitor.Enter(lockObject = ConnectionPoolRegistry.instanceLock, ref lockTaken);
					if (null == ConnectionPoolRegistry.instance)
					{
						ConnectionPoolRegistry.instance = new ConnectionPoolRegistry();
					}
				}
				finally
				{
					if (lockTaken)
					{
						System.Threading.Monitor.Exit(lockObject);
					}
				}
			}
			return ConnectionPoolRegistry.instance;
		}

		public void OnCleanupTimer(object state)
		{
			lock (this.syncRoot)
			{
				if (this.pools.Count != 0)
				{
					foreach (ConnectionPool pool in this.pools.Values)
					{
						pool.RecycleIdle();
					}
				}
			}
		}
	}
}
