/*
 * Reads the lump sum payments of one employee income stream through a manager bound to a single
 * NHibernate session. The context-taking constructor builds a session factory, opens a session
 * from it and passes the session to the manager. The getter only delegates. Dispose rolls back any
 * active transaction and then closes the session and the factory.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpLumpSumPaymentController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpLumpSumPaymentManager WePayEvnt0004EmpLumpSumPaymentManager;
        public readonly ISession Session;

        /// <summary>
        /// Sets nothing, so the getter throws NullReferenceException on an instance built this way.
        /// </summary>
        public WePayEvnt0004EmpLumpSumPaymentController()
        {
        }

        public WePayEvnt0004EmpLumpSumPaymentController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            // The manager works through this session, which is why the session is opened before
            // the manager is built.
            WePayEvnt0004EmpLumpSumPaymentManager = new WePayEvnt0004EmpLumpSumPaymentManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // Any active transaction is rolled back so the session does not close with
                // uncommitted work.
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            if (FenteVikContext != null)
            {
                // Closed after the session because the session came from this factory.
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            WePayEvnt0004EmpLumpSumPaymentManager = null;
        }

        /// <summary>
        /// Called once per income stream with that stream's id.
        /// </summary>
        public List<PayEvnt0004EmpLumpSumPaymentView> GetWePayEvnt0004EmpLumpSumPaymentList(int idStp2PayEvntEmpIncomeStream)
        {
            return WePayEvnt0004EmpLumpSumPaymentManager.GetWePayEvnt0004EmpLumpSumPaymentList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
