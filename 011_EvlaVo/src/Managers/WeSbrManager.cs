/*
 * Reads and writes SBR header, connection and document-link records through one NHibernate
 * session. A polling caller can fetch the headers still to be processed for one service type, load
 * a header's connections and links by its id, record a header together with a new connection
 * attempt in a single transaction, or delete a header and a connection together. Writes roll back
 * on failure. Posting wraps the error in a new Exception, while deleting rethrows it unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NHibernate;
using NHibernate.Linq;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Managers
{
    public class WeSbrManager
    {
        private readonly ISession _session;

        public WeSbrManager(ISession session)
        {
            _session = session;
        }

        public List<SbrHeader> GetOutstandingSbrHeader(string serviceType, int RetrySeconds)
        {
            // Headers with status 0 or 5 are always returned, but status 7 headers only once their
            // StatusDate is older than RetrySeconds. With RetrySeconds 300 the cutoff is now minus
            // five minutes, so a status-7 header updated two minutes ago is skipped. DateTime.Now
            // is local time, so StatusDate must be stored on the same clock.
            DateTime retryIfBeforeTime = DateTime.Now.AddSeconds(-1 * RetrySeconds);

            return _session.Query<SbrHeader>()
                .Where(x => x.Status == 0 || x.Status == 5 || (x.Status == 7 && x.StatusDate < retryIfBeforeTime))
                .Where(x => x.ServiceType == serviceType)
                .ToList();
        }

        public SbrHeader GetSbrHeaderById(int id)
        {
            return _session.Get<SbrHeader>(id);
        }

        public List<SbrConnection> GetSbrConnections(int idSbrHeader)
        {
            return _session.Query<SbrConnection>()
                .Where(x => x.SbrHeaderId == idSbrHeader)
                .ToList();
        }

        public List<SbrDocumentLink> GetSbrDocumentLinks(int idSbrHeader)
        {
            return _session.Query<SbrDocumentLink>()
                .Where(x => x.SbrHeaderId == idSbrHeader)
                .ToList();
        }

        public SbrConnection PostSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            ITransaction transaction = _session.BeginTransaction();

            try
            {
                // Save runs first, so the header is persisted even when no connection is passed
                // in.
                _session.Save(sbrHeader);

                if (sbrConnection != null)
                {
                    // The connection is inserted with SQL rather than saved as an entity. Its
                    // SbrHeaderId must therefore already hold the header's id, and the returned
                    // object gets no new id from this insert.
                    IQuery query = _session.CreateSQLQuery(
                        "INSERT INTO SbrConnection (SbrHeaderId, ConnectionTime, ConnectionStatus, Attempt, Response, DetailedResponse, XbrlRequest, XbrlResponse, ReceiptId, ReceiptPayload) VALUES (:sbrHeaderId, :connectionTime, :connectionStatus, :attempt, :response, :detailedResponse, :xbrRequest, :xbrResponse, :receiptId, :reciptPayload)");
                    query.SetParameter("sbrHeaderId",   sbrConnection.SbrHeaderId);
                    // DateTimeNoMs stores ConnectionTime without its milliseconds.
                    query.SetParameter("connectionTime",     sbrConnection.ConnectionTime, NHibernateUtil.DateTimeNoMs);
                    query.SetParameter("connectionStatus",   sbrConnection.ConnectionStatus);
                    query.SetParameter("attempt",            sbrConnection.Attempt);
                    query.SetParameter("response",           sbrConnection.Response);
                    query.SetParameter("detailedResponse",   sbrConnection.DetailedResponse);
                    query.SetParameter("xbrRequest",         sbrConnection.XbrlRequest); 
                    query.SetParameter("xbrResponse",        sbrConnection.XbrlResponse); 
                    query.SetParameter("receiptId",          sbrConnection.ReceiptId); 
                    query.SetParameter("reciptPayload",      sbrConnection.ReceiptPayload);

                    query.ExecuteUpdate();

                    // After this commit the transaction is no longer active, so the check below
                    // skips a second commit.
                    if (transaction.IsActive)
                        transaction.Commit();
                }

                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (Exception e)
            {
                if (transaction.IsActive)
                    transaction.Rollback();

                throw new Exception("Error saving SbrHeader or SbrConnection " + e.ToString());
            }

            return sbrConnection;
        }

        /// <summary>
        /// Deletes both objects together; on failure the transaction is rolled back and the
        /// exception is rethrown to the caller.
        /// </summary>
        public void DeleteSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            ITransaction transaction = _session.BeginTransaction();

            try
            {
                _session.Delete(sbrHeader);
                _session.Delete(sbrConnection);

                if (transaction.IsActive)
                    transaction.Commit();
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                    transaction.Rollback();
                throw;
            }

        }
    }
}
