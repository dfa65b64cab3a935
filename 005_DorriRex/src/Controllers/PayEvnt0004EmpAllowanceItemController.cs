/*
 * Looks up allowance item views for one income stream, passing the call to a manager that works on
 * the session opened in the context constructor. PayEvnt0004Controller creates one of these per
 * GetEmpIncomeStreamList call and disposes it once all streams are read. Dispose rolls back any
 * active transaction, closes the session and clears the manager, so the lookup works only before
 * disposal.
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
    public class PayEvnt0004EmpAllowanceItemController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpAllowanceItemManager PayEvnt0004EmpAllowanceItemManager;

        public readonly ISession Session;

        /// <summary>
        /// With this constructor nothing is opened, so Dispose has no session to close and the
        /// lookup has no manager.
        /// </summary>
        public PayEvnt0004EmpAllowanceItemController()
        {
        }

        public PayEvnt0004EmpAllowanceItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpAllowanceItemManager = new PayEvnt0004EmpAllowanceItemManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Rollback precedes Close so an unfinished transaction is discarded, not
                // committed, when the session ends.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpAllowanceItemManager = null;
        }
        /// <summary>
        /// The argument is an income stream ID; the caller passes each stream's
        /// idPayEvnt0004EmpIncomeStream.
        /// </summary>
        public List<PayEvnt0004EmpAllowanceItemView> GetPayEvnt0004EmpAllowanceItemList(int idStp2PayEvntEmpIncomeStream)
        {
            return this.PayEvnt0004EmpAllowanceItemManager.GetPayEvnt0004EmpAllowanceItemList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
