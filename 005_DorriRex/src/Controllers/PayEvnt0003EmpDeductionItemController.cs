/*
 * Looks up deduction item views for one employee row of a pay event, handing each call to a
 * manager that shares the single session opened in the context constructor. The constructor
 * creates the session factory, opens the session and builds the manager in that order. Dispose
 * rolls back any active transaction and closes the session, after which the manager reference is
 * null.
 */
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using DorriRex.Utils;

namespace DorriRex.Controllers
{
    public class PayEvnt0003EmpDeductionItemController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0003EmpDeductionItemManager PayEvnt0003EmpDeductionItemManager;

        public readonly ISession Session;

        /// <summary>
        /// No session or manager is created here, so Dispose has nothing to close and lookups have
        /// no manager to call.
        /// </summary>
        public PayEvnt0003EmpDeductionItemController()
        {
        }

        public PayEvnt0003EmpDeductionItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0003EmpDeductionItemManager = new PayEvnt0003EmpDeductionItemManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // An active transaction is rolled back before Close so nothing uncommitted is
                // written when this object is disposed.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0003EmpDeductionItemManager = null;
        }
        public PayEvnt0003EmpDeductionItemView GDeductionItemayEvnt0003EmpDeductionItemDetails(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpDeductionItemManager.GetPayEvnt0003EmpDeductionItemDetails(idPayEvntEmp);
        }
        /// <summary>
        /// The employee row ID goes to the manager unchanged, and the manager's list is returned as
        /// it comes.
        /// </summary>
        public List<PayEvnt0003EmpDeductionItemView> GetPayEvnt0003EmpDeductionItemList(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpDeductionItemManager.GetPayEvnt0003EmpDeductionItemList(idPayEvntEmp);
        }
    }
}
