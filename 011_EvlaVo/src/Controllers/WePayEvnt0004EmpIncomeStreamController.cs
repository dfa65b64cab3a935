/*
 * Reads the income streams of one employee record through a manager that works on one NHibernate
 * session. The context-taking constructor builds a session factory, opens a session and passes it
 * to the manager. The getter delegates to that manager. Dispose rolls back any active transaction
 * and closes the session and the factory. Its result drives the per-stream lookups of five other
 * item controllers.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpIncomeStreamController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        /// <summary>
        /// Built per instance from the context and closed in Dispose.
        /// </summary>
        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpIncomeStreamManager WePayEvnt0004EmpIncomeStreamManager;
        public readonly ISession Session;
        
        public WePayEvnt0004EmpIncomeStreamController()
        {
        }

        public WePayEvnt0004EmpIncomeStreamController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            // Needs the session opened on the line above, so these steps cannot be reordered.
            WePayEvnt0004EmpIncomeStreamManager = new WePayEvnt0004EmpIncomeStreamManager(Session);
        }
        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // The rollback happens before Close so that uncommitted work is dropped.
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

            WePayEvnt0004EmpIncomeStreamManager = null;
        }

        /// <summary>
        /// Each returned stream's idPayEvnt0004EmpIncomeStream becomes the key for the allowance,
        /// ETP, lump sum, paid leave and salary sacrifice lookups.
        /// </summary>
        public List<PayEvnt0004EmpIncomeStreamView> GetWePayEvnt0004EmpIncomeStreamList(int idPayEvntEmp)
        {
            return WePayEvnt0004EmpIncomeStreamManager.GetWePayEvnt0004EmpIncomeStreamList(idPayEvntEmp);
        }
    }
}
