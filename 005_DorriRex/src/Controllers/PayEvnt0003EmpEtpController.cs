/*
 * Looks up Etp views for one employee row of a pay event through a manager that uses the session
 * this object opens. The context constructor builds the session factory, opens the session and
 * creates the manager over it. Dispose rolls back any transaction still active, closes the session
 * and clears the manager, so the lookups are usable only before that call.
 */
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using DorriRex.Utils;

namespace DorriRex.Controllers
{
    public class PayEvnt0003EmpEtpController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0003EmpEtpManager PayEvnt0003EmpEtpManager;

        public readonly ISession Session;

        /// <summary>
        /// The session and manager stay null with this constructor, so only Dispose can be called
        /// without a null reference.
        /// </summary>
        public PayEvnt0003EmpEtpController()
        {
        }

        public PayEvnt0003EmpEtpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0003EmpEtpManager = new PayEvnt0003EmpEtpManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Rollback comes first so closing the session never leaves an active transaction's
                // work pending.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0003EmpEtpManager = null;
        }
        /// <summary>
        /// Both lookups take the same employee row ID and pass it to the manager unchanged.
        /// </summary>
        public PayEvnt0003EmpEtpView GetPayEvnt0003EmpEtpDetails(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpEtpManager.GetPayEvnt0003EmpEtpDetails(idPayEvntEmp);
        }
        public List<PayEvnt0003EmpEtpView> GetPayEvnt0003EmpEtpList(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpEtpManager.GetPayEvnt0003EmpEtpList(idPayEvntEmp);
        }
    }
}
