/*
 * Records one error entry in the BranelorLog table by running a parameterised SQL INSERT inside a
 * transaction it opens on the injected NHibernate session. The timestamp is bound as DateTimeNoMs,
 * so its milliseconds are not stored. Any exception is caught after the rollback and is not
 * rethrown, so callers get no signal of whether the row was written.
 */
using NHibernate;
using System;
using WebApiViewModels.FenteVikParyollViewModels;

namespace EvlaVo.Managers
{
    /// <summary>
    /// Writes service call errors to the BranelorLog table through the session it is given.
    /// </summary>
    public class WeBranelorLogsErrorManager
    {
        private readonly ISession _session;

        public WeBranelorLogsErrorManager(ISession session)
        {
            _session = session;
        }

        public void PostBranelorLogsErrorMessage(BranelorLogsErrorView branelorLogError)
        {
            var trn = _session.BeginTransaction();

            try
            {
                _session.CreateSQLQuery($@"INSERT INTO BranelorLog (BranelorLogDateTime, BranelorParams, ErrorMessage, CallType) VALUES (:branelorLogsDateTime, :branelorParams, :errorMessage, :callType)")
                    .SetParameter("branelorLogsDateTime", branelorLogError.BranelorLogsDateTime, NHibernateUtil.DateTimeNoMs)
                    .SetParameter("branelorParams", branelorLogError.BranelorParams)
                    .SetParameter("errorMessage", branelorLogError.ErrorMessage)
                    .SetParameter("callType", branelorLogError.CallType)
                    .ExecuteUpdate();


                // Commit is called only while the transaction is still active, so it is never
                // called on one that has already ended.
                if (trn.IsActive)
                    trn.Commit();
            }
            catch (Exception)
            {
                if (trn.IsActive)
                    trn.Rollback();
            }
        }
    }
}
