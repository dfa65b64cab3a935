/*
 * Looks up salary sacrifice views for one income stream through a manager bound to the session
 * this object opens. The context constructor creates the session factory, opens the session and
 * builds the manager, in that order. GetEmpIncomeStreamList makes one instance per employee and
 * disposes it in a finally block, which rolls back any active transaction, closes the session and
 * clears the manager.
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
    public class PayEvnt0004EmpSalarySacrificeController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpSalarySacrificeManager PayEvnt0004EmpSalarySacrificeManager;

        public readonly ISession Session;

        /// <summary>
        /// Leaves session and manager null, so the lookup has no manager and Dispose has nothing to
        /// close.
        /// </summary>
        public PayEvnt0004EmpSalarySacrificeController()
        {
        }

        public PayEvnt0004EmpSalarySacrificeController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpSalarySacrificeManager = new PayEvnt0004EmpSalarySacrificeManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // The rollback before Close keeps an unfinished transaction from being committed
                // on disposal.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpSalarySacrificeManager = null;
        }
        /// <summary>
        /// Receives each stream's idPayEvnt0004EmpIncomeStream and returns the manager's list
        /// unchanged.
        /// </summary>
        public List<PayEvnt0004EmpSalarySacrificeView> GetPayEvnt0004EmpSalarySacrificeList(int idStp2PayEvntEmpIncomeStream)
        {
            return this.PayEvnt0004EmpSalarySacrificeManager.GetPayEvnt0004EmpSalarySacrificeList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
