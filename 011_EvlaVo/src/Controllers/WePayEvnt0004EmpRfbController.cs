/*
 * Reads the RFB records of one employee record through a manager that works on a single NHibernate
 * session. The context-taking constructor builds a session factory, opens a session and passes it
 * to the manager. The getter delegates to that manager. Dispose rolls back any active transaction
 * and closes the session and the factory.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpRfbController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpRfbManager WePayEvnt0004EmpRfbManager;
        public readonly ISession Session;

        /// <summary>
        /// Leaves all fields null, so Dispose skips both of its cleanup blocks.
        /// </summary>
        public WePayEvnt0004EmpRfbController()
        {
        }

        public WePayEvnt0004EmpRfbController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            // The session has to be opened first because the manager takes it as its only
            // argument.
            WePayEvnt0004EmpRfbManager = new WePayEvnt0004EmpRfbManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // An active transaction is rolled back so the session closes with nothing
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

            WePayEvnt0004EmpRfbManager = null;
        }

        /// <summary>
        /// ReadPayEvntFromPayEventId passes an employee record id here, even though the parameter
        /// is named idPayEvnt.
        /// </summary>
        public List<PayEvnt0004EmpRfbView> GetWePayEvnt0004EmpRfbList(int idPayEvnt)
        {
            return WePayEvnt0004EmpRfbManager.GetWePayEvnt0004EmpRfbList(idPayEvnt);
        }
    }
}
