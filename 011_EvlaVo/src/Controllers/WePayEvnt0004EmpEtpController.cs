/*
 * Reads the ETP records of one employee income stream through a manager bound to a single
 * NHibernate session. The context-taking constructor creates a session factory, opens a session
 * from it and hands the session to the manager. The getter only delegates. Dispose rolls back any
 * active transaction and then closes the session and the factory this instance created.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpEtpController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpEtpManager WePayEvnt0004EmpEtpManager;
        /// <summary>
        /// Readonly and set only by the context-taking constructor, so the instance keeps one
        /// session for its whole life.
        /// </summary>
        public readonly ISession Session;

        public WePayEvnt0004EmpEtpController()
        {
        }

        public WePayEvnt0004EmpEtpController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpEtpManager = new WePayEvnt0004EmpEtpManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // An active transaction is rolled back so that closing the session leaves nothing
                // uncommitted.
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            if (FenteVikContext != null)
            {
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            // Clearing the manager makes calls after Dispose fail at once.
            WePayEvnt0004EmpEtpManager = null;
        }

        /// <summary>
        /// Receives an income stream id, once per stream, from ReadPayEvntFromPayEventId's helper.
        /// </summary>
        public List<PayEvnt0004EmpEtpView> GetWePayEvnt0004EmpEtpList(int idStp2PayEvntEmpIncomeStream)
        {
            return WePayEvnt0004EmpEtpManager.GetWePayEvnt0004EmpEtpList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
