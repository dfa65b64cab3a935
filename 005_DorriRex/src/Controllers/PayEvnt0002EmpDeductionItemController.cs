/*
 * Reads deduction-item views for a pay-event employee id, single or as a list, through a manager
 * that is given the NHibernate session this controller opens from its own session factory. Reads
 * only work after the meridian-context constructor; Dispose rolls back an active transaction,
 * closes and disposes the session, and drops the manager.
 */
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Controllers
{
    public class PayEvnt0002EmpDeductionItemController
    {

        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0002EmpDeductionItemManager PayEvnt0002EmpDeductionItemManager;

        public readonly ISession Session;


        /// <summary>
        /// Fields stay null here, so Dispose is a no-op and reads throw NullReferenceException.
        /// </summary>
        public PayEvnt0002EmpDeductionItemController()
		{
		}

        public PayEvnt0002EmpDeductionItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            // Each controller instance builds its own factory through Helper and opens one session
            // from it.
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0002EmpDeductionItemManager = new PayEvnt0002EmpDeductionItemManager(this.Session);
        }

        public void Dispose()
        {

            if (Session != null)
            {
                if (Session.GetCurrentTransaction() != null && Session.GetCurrentTransaction().IsActive)
                {
                    Session.GetCurrentTransaction().Rollback();
                }
                Session.Close();
                Session.Dispose();
            }
            // The session field still holds the closed session afterwards, because it is readonly.
            PayEvnt0002EmpDeductionItemManager = null;
        }

        public PayEvnt0002EmpDeductionItemView GDeductionItemayEvnt0002EmpDeductionItemDetails(int idPayEvntEmp)
        {

            return this.PayEvnt0002EmpDeductionItemManager.GetPayEvnt0002EmpDeductionItemDetails(idPayEvntEmp);
        }

        public List<PayEvnt0002EmpDeductionItemView> GetPayEvnt0002EmpDeductionItemList(int idPayEvntEmp)
        {
            return this.PayEvnt0002EmpDeductionItemManager.GetPayEvnt0002EmpDeductionItemList(idPayEvntEmp);
        }
    }
}
