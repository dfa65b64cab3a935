/*
 * Reads the deduction items of one employee record through a manager bound to a single NHibernate
 * session. The context-taking constructor builds a session factory, opens a session and passes it
 * to the manager. The getter delegates to that manager. Dispose, called explicitly because the
 * class does not implement IDisposable, rolls back any active transaction and closes the session
 * and factory.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpDeductionItemController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpDeductionItemManager WePayEvnt0004EmpDeductionItemManager;
        public readonly ISession Session;

        /// <summary>
        /// Leaves every field null, so Dispose does nothing on an instance built this way.
        /// </summary>
        public WePayEvnt0004EmpDeductionItemController()
        {
        }

        public WePayEvnt0004EmpDeductionItemController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpDeductionItemManager = new WePayEvnt0004EmpDeductionItemManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // Rolling back first keeps uncommitted work from remaining when the session
                // closes.
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            if (FenteVikContext != null)
            {
                // Closed after the session that was opened from it.
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            WePayEvnt0004EmpDeductionItemManager = null;
        }

        /// <summary>
        /// ReadPayEvntFromPayEventId calls this with an employee record id, idPayEvnt0004Emp, even
        /// though the parameter is named idPayEvnt.
        /// </summary>
        public List<PayEvnt0004EmpDeductionItemView> GetWePayEvnt0004EmpDeductionItemList(int idPayEvnt)
        {
            return WePayEvnt0004EmpDeductionItemManager.GetWePayEvnt0004EmpDeductionItemList(idPayEvnt);
        }
    }
}
