/*
 * Looks up, saves and deletes SbrHeader and SbrConnection records through one NHibernate session.
 * Lookups use LINQ queries. Writes use an explicit transaction and handle a header and its
 * connection together, so a failure rolls back both. Connections belong to a header through
 * SbrHeaderId.
 */
using NHibernate;
using NHibernate.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Managers
{
    public class SbrManager
    {
        private readonly ISession _session;

        public SbrManager(ISession session) 
        {
            _session = session;
        }

        public List<SbrHeader> GetOutstandingSbrHeader(string serviceType, int RetrySeconds)
        {
            // The cutoff is the current local time minus RetrySeconds. With RetrySeconds 300 at
            // 10:05:00, the cutoff is 10:00:00.
            var retryIfBeforeTime = DateTime.Now.AddSeconds(-1 * RetrySeconds);
            // && binds tighter than ||, so the StatusDate cutoff applies only to status 7. Rows
            // with status 0 or 5 match whatever their StatusDate, and every match must also have
            // the given ServiceType.
            return _session.Query<SbrHeader>()
                .Where(x => x.Status == 0 ||
                    x.Status == 5 ||
                    x.Status == 7
                    && x.StatusDate < retryIfBeforeTime)
                .Where(x => x.ServiceType == serviceType).ToList();
        }

        public SbrHeader GetSbrHeaderById(int id)
        {
            return _session.Get<SbrHeader>(id);
        }

        public List<SbrConnection> GetSbrConnections(int idSbrHeader)
        {
            return _session.Query<SbrConnection>()
                .Where(x => x.SbrHeaderId == idSbrHeader).ToList();
        }

        public SbrConnection PostSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            var transaction = _session.BeginTransaction();
            try
            {
                _session.Save(sbrHeader);
                // A null connection is allowed. Only the header is saved, and null is returned.
                if (sbrConnection != null)
                {
                    _session.Save(sbrConnection);
                }
                // The commit happens only while the transaction is still active. On any failure,
                // an active transaction is rolled back, so this call leaves neither record saved.
                if (transaction.IsActive)
                {
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }
                // The new exception carries the original exception's text in its message, not as
                // its InnerException.
                throw new Exception($"Error saving SbrHeader or SbrConnection {ex}");
            }
            return sbrConnection;
        }

        public void DeleteSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            var transaction = _session.BeginTransaction();
            try
            {
                _session.Delete(sbrHeader);
                // The header and the connection are deleted inside the same transaction, so one is
                // not removed without the other.
                _session.Delete(sbrConnection);

                if (transaction.IsActive)
                {
                    transaction.Commit();
                }
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }
                // Unlike the save path, the delete path rethrows the original exception unchanged
                // after the rollback.
                throw;
            }
            
        }
    }
}
