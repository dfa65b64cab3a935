/*
 * Keeps idle PooledConnection objects for one pool key in a FIFO queue. A Monitor on the queue
 * guards it, and a semaphore's count follows the queued entries. Return enqueues and releases the
 * semaphore, while Take waits on it and then dequeues, so a signaled wait has an entry to remove.
 * RecycleIdle cycles through the available connections, closing expired or non-reusable ones
 * through Discard and re-queuing the rest.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Licensing
{
	internal sealed class ConnectionPool
	{
		private string key;

		private long idleTimeout;

		private int availableCount;

		private int totalCount;

		private readonly Queue<PooledConnection> queue;

		private Semaphore semaphore;

		public void RecycleIdle()
		{
			// The count is read once, so connections re-queued during the pass do not extend the
			// loop.
			int count = this.availableCount;
			int index = 0;
			while (index < count)
			{
				if (this.availableCount > 0)
				{
					try
					{
						PooledConnection connection = this.Take(1);
						if (connection != null)
						{
							// Re-queuing with keepAlive false passes an expiry of -1, which
							// Prepare ignores, so the old expiry is kept rather than renewed.
							if (connection.GetExpiry() < ArrayCopier.e() || !connection.IsReusable())
							{
								this.Discard(connection);
							}
							else
							{
								this.Return(connection, false);
							}
						}
					}
					catch (Exception)
					{
					}
				}
				index++;
			}
		}

		private void Return(PooledConnection connection, bool keepAlive)
		{
			string url = connection.GetKey();
			long expiry = keepAlive ? (ArrayCopier.e() + this.idleTimeout) : -1L;
			if (!connection.IsReusable())
			{
				this.Discard(connection);
				return;
			}
			connection.Prepare(expiry);
			string poolKey = "";
			bool matches;
			try
			{
				// The connection's key is rebuilt with no auth or settings parts. A failure to
				// build it, or a mismatch with this pool's key, closes the connection instead of
				// queuing it.
				poolKey = ConnectionPoolRegistry.BuildPoolKey(url, null, null, null);
				matches = ExpressionUtil.a(this.key, poolKey, true);
			}
			catch (Exception)
			{
				matches = false;
			}
			if (!matches)
			{
				this.Discard(connection);
				return;
			}
			bool lockTaken = false;
			try
			{
				// The enqueue, the counter increment and the semaphore release happen under one
				// lock, so the count and the queue change together.
				System.Threading.Monitor.Enter(this.queue, ref lockTaken);
				connection.Activate(url);
				this.queue.Enqueue(connection);
				System.Threading.Interlocked.Increment(ref this.availableCount);
				this.semaphore.Release();
			}
			finally
			{
				if (lockTaken)
				{
					System.Threading.Monitor.Exit(this.queue);
				}
			}
		}

		private PooledConnection Take(int timeout)
		{
			bool signaled = false;
			PooledConnection connection = null;
			long deadline = timeout + ArrayCopier.e();
			// A timeout of zero or less waits indefinitely in 20 ms slices, and a positive one
			// retries WaitOne until the deadline passes. Interrupted waits are retried, and null
			// is returned if no signal arrives.
			while (timeout <= 0 || (timeout > 0 && deadline > ArrayCopier.e()))
			{
				try
				{
					if (timeout <= 0)
					{
						signaled = this.semaphore.WaitOne(20);
					}
					else
					{
						signaled = this.semaphore.WaitOne(timeout);
					}
					if (signaled)
					{
						break;
					}
				}
				catch (ThreadInterruptedException)
				{
				}
			}
			if (signaled)
			{
				bool lockTaken = false;
				try
				{
					System.Threading.Monitor.Enter(this.queue, ref lockTaken);
					System.Threading.Interlocked.Decrement(ref this.availableCount);
					connection = this.queue.Dequeue();
				}
				finally
				{
					if (lockTaken)
					{
						System.Threading.Monitor.Exit(this.queue);
					}
				}
			}
			return connection;
		}

		private void Discard(PooledConnection connection)
		{
			// The total count is lowered before the connection is closed.
			System.Threading.Interlocked.Decrement(ref this.totalCount);
			connection.Close();
		}
	}
}
