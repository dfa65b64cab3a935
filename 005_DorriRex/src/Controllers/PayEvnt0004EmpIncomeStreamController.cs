/*
 * Lists the income streams of one employee row through a manager bound to the session this object
 * opens. Each returned view's idPayEvnt0004EmpIncomeStream is the key PayEvnt0004Controller then
 * uses for five item lookups per stream. The context constructor opens the session and builds the
 * manager; Dispose rolls back any active transaction, closes the session and clears the manager.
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
    public class PayEvnt0004EmpIncomeStreamController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpIncomeStreamManager PayEvnt0004EmpIncomeStreamManager;

        public readonly ISession Session;

        /// <summary>
        /// Leaves all fields null, so the lookup has no manager and Dispose skips the session
        /// steps.
        /// </summary>
        public PayEvnt0004EmpIncomeStreamController()
        {
        }

        public PayEvnt0004EmpIncomeStreamController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpIncomeStreamManager = new PayEvnt0004EmpIncomeStreamManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // An active transaction is rolled back first so closing the session commits
                // nothing.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpIncomeStreamManager = null;
        }
        /// <summary>
        /// Takes an employee row ID, idPayEvnt0004Emp in the shown caller; an empty result means
        /// that employee gets no income stream items and no item queries run.
        /// </summary>
        public List<PayEvnt0004EmpIncomeStreamView> GetPayEvnt0004EmpIncomeStreamList(int idPayEvntEmp)
        {
            return this.PayEvnt0004EmpIncomeStreamManager.GetPayEvnt0004EmpIncomeStreamList(idPayEvntEmp);
        }
    }
}
