/*
 * Looks up deduction items for one employee row through a manager that shares the session opened
 * in the context constructor. The constructor creates the session factory, opens the session and
 * builds the manager in that order. PayEvnt0004Controller uses one instance across all employees
 * of an event and disposes it in a finally block, which rolls back any active transaction and
 * closes the session.
 */
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using DorriRex.Utils;

namespace DorriRex.Controllers
{
    public class PayEvnt0004EmpDeductionItemController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpDeductionItemManager PayEvnt0004EmpDeductionItemManager;

        public readonly ISession Session;

        /// <summary>
        /// Nothing is created here, so Dispose skips the session steps and the lookup has no
        /// manager.
        /// </summary>
        public PayEvnt0004EmpDeductionItemController()
        {
        }

        public PayEvnt0004EmpDeductionItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpDeductionItemManager = new PayEvnt0004EmpDeductionItemManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // The rollback keeps work from an unfinished transaction out of the database when
                // the session closes.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpDeductionItemManager = null;
        }
        /// <summary>
        /// The only caller shown passes an employee row ID, idPayEvnt0004Emp, despite the parameter
        /// name.
        /// </summary>
        public List<PayEvnt0004EmpDeductionItemView> GetPayEvnt0004EmpDeductionItemList(int idPayEvnt)
        {
            return this.PayEvnt0004EmpDeductionItemManager.GetPayEvnt0004EmpDeductionItemList(idPayEvnt);
        }
    }
}
