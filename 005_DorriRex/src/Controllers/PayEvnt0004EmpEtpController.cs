/*
 * Looks up Etp views for one income stream by forwarding to a manager on the session this object
 * opens. The context constructor opens the session before creating the manager, because the
 * manager takes it. PayEvnt0004Controller creates one instance per employee in
 * GetEmpIncomeStreamList and disposes it there, which rolls back any active transaction and closes
 * the session.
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
    public class PayEvnt0004EmpEtpController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpEtpManager PayEvnt0004EmpEtpManager;

        public readonly ISession Session;

        /// <summary>
        /// This constructor opens nothing, so the lookup has no manager and Dispose has no session
        /// to close.
        /// </summary>
        public PayEvnt0004EmpEtpController()
        {
        }

        public PayEvnt0004EmpEtpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpEtpManager = new PayEvnt0004EmpEtpManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Rolling back before Close means disposal never commits unfinished work.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpEtpManager = null;
        }
        /// <summary>
        /// Receives each stream's idPayEvnt0004EmpIncomeStream from GetEmpIncomeStreamList.
        /// </summary>
        public List<PayEvnt0004EmpEtpView> GetPayEvnt0004EmpEtpList(int idStp2PayEvntEmpIncomeStream)
        {
            return this.PayEvnt0004EmpEtpManager.GetPayEvnt0004EmpEtpList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
