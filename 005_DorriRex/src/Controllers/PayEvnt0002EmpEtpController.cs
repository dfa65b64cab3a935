/*
 * Gives ETP views for a pay-event employee id, as one record or a list, by delegating to a manager
 * constructed over a session this controller opens. The meridian-context constructor sets up
 * factory, session and manager in that order; Dispose undoes it by rolling back an active
 * transaction and closing the session.
 */
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Controllers
{
    public class PayEvnt0002EmpEtpController
    {

        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0002EmpEtpManager PayEvnt0002EmpEtpManager;

        public readonly ISession Session;

        /// <summary>
        /// Nothing is initialised here, so reads would throw NullReferenceException and Dispose has
        /// no session to close.
        /// </summary>
        public PayEvnt0002EmpEtpController()
		{
		}

        public PayEvnt0002EmpEtpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0002EmpEtpManager = new PayEvnt0002EmpEtpManager(this.Session);
        }

        public void Dispose()
        {

            if (Session != null)
            {
                // Rollback comes before Close so that pending changes are discarded.
                if (Session.GetCurrentTransaction() != null && Session.GetCurrentTransaction().IsActive)
                {
                    Session.GetCurrentTransaction().Rollback();
                }
                Session.Close();
                Session.Dispose();
            }
            PayEvnt0002EmpEtpManager = null;
        }

        public PayEvnt0002EmpEtpView GetPayEvnt0002EmpEtpDetails(int idPayEvntEmp)
        {

            return this.PayEvnt0002EmpEtpManager.GetPayEvnt0002EmpEtpDetails(idPayEvntEmp);
        }

        public List<PayEvnt0002EmpEtpView> GetPayEvnt0002EmpEtpList(int idPayEvntEmp)
        {
            return this.PayEvnt0002EmpEtpManager.GetPayEvnt0002EmpEtpList(idPayEvntEmp);
        }
    }
}
