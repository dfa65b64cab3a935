/*
 * Tracks a single pending transaction on a connection. Commit and Rollback each forward to the
 * connection once and then mark the transaction closed. Disposing a transaction that is still
 * pending rolls it back.
 */
using System;
using System.Data;
using System.Data.Common;

using Licensing;

namespace System.Data.CData.ApacheHive {
	public class ApacheHiveTransaction : DbTransaction {
		private ApacheHiveConnection connection;
		private Boolean open;
		private IsolationLevel isolationLevel;

		/// <summary>
		/// When no level is given, the transaction uses ReadCommitted.
		/// </summary>
		public ApacheHiveTransaction(ApacheHiveConnection connection) : this(connection, System.Data.IsolationLevel.ReadCommitted) { }

		public ApacheHiveTransaction(ApacheHiveConnection connection, IsolationLevel isolationLevel) {
			this.connection = connection;
			open = true;
			this.isolationLevel = isolationLevel;
		}

		public override IsolationLevel IsolationLevel { get { return isolationLevel; } }

		public override void Commit() {
			// A second Commit or Rollback throws, because open is cleared after the first one.
			// With a null connection, the call only closes the transaction.
			if(!open)
				throw new InvalidOperationException(Localizer.T("Transaction has already been committed or is not pending", new object[0]));
			if(connection != null)
				connection.CommitTransaction();
			open = false;
		}

		public override void Rollback() {
			if(!open)
				throw new InvalidOperationException(Localizer.T("Transaction has already been committed or is not pending", new object[0]));
			if(connection != null)
				connection.RollbackTransaction();
			open = false;
		}

		protected override DbConnection DbConnection { get { return connection; } }

		public ApacheHiveConnection Connection { get { return connection; } }

		protected override void Dispose(Boolean disposing) {
			// Only an explicit dispose of a pending transaction rolls back. A committed or
			// rolled-back transaction is left alone.
			if(disposing && open && null != Connection)
				Rollback();
		}
	}
}
