/*
 * Gives read access to the deduction-item records of one pay event employee by wrapping a manager
 * that works on a single NHibernate session. The context-taking constructor builds a session
 * factory, opens a session from it and hands that session to the manager. Both getters only
 * delegate to that manager. Dispose rolls back any open transaction and then closes the session
 * and the factory, so it must run once the getters are no longer needed.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0003EmpDeductionItemController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        /// <summary>
        /// Built per instance from the context, so each controller owns its own factory and has to
        /// close it in Dispose.
        /// </summary>
        public ISessionFactory FenteVikContext;
        public WePayEvnt0003EmpDeductionItemManager WePayEvnt0003EmpDeductionItemManager;
        public readonly ISession Session;
        
        /// <summary>
        /// Leaves the context, factory, session and manager null, so Dispose skips both cleanup
        /// blocks.
        /// </summary>
        public WePayEvnt0003EmpDeductionItemController()
        {
        }

        public WePayEvnt0003EmpDeductionItemController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0003EmpDeductionItemManager = new WePayEvnt0003EmpDeductionItemManager(Session);
        }
        public void Dispose()
        {
            if (Session != null)
            {
                // An active transaction is rolled back before closing, so the session is never
                // closed with uncommitted work still pending.
                var currentTransaction = Session.GetCurrentTransaction();
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            // Closed after the session because the session was opened from this factory.
            if (FenteVikContext != null)
            {
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            WePayEvnt0003EmpDeductionItemManager = null;
        }

        public PayEvnt0003EmpDeductionItemView GetWePayEvntEmpDeductionItemDetails(int idPayEvntEmpDeductionItem)
        {
            return WePayEvnt0003EmpDeductionItemManager.GetWePayEvntEmpDeductionItemDetails(idPayEvntEmpDeductionItem);
        }

        public List<PayEvnt0003EmpDeductionItemView> GetWePayEvnt0003EmpDeductionItemList(int idPayEvntEmp)
        {
            return WePayEvnt0003EmpDeductionItemManager.GetWePayEvnt0003EmpDeductionItemList(idPayEvntEmp);
        }
    }
}
