/*
 * Gives read access to allowance-item views for one pay-event employee by forwarding each call to
 * a manager bound to an NHibernate session that this controller opens itself. Reads only work
 * after the meridian-context constructor has run; Dispose then rolls back any active transaction
 * and closes that session.
 */
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Controllers
{
    public class PayEvnt0002EmpAllowanceItemController
    {

        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0002EmpAllowanceItemManager PayEvnt0002EmpAllowanceItemManager;

        public readonly ISession Session;

        /// <summary>
        /// Leaves every field null, so Dispose does nothing and either read method throws
        /// NullReferenceException.
        /// </summary>
        public PayEvnt0002EmpAllowanceItemController()
		{
		}

        public PayEvnt0002EmpAllowanceItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            // The manager is handed the session opened just above, so its reads run on that one
            // session.
            this.PayEvnt0002EmpAllowanceItemManager = new PayEvnt0002EmpAllowanceItemManager(this.Session);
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
            // Clearing the manager makes any later read on this instance throw
            // NullReferenceException.
            PayEvnt0002EmpAllowanceItemManager = null;
        }

        public PayEvnt0002EmpAllowanceItemView GAllowanceItemayEvnt0002EmpAllowanceItemDetails(int idPayEvntEmp)
        {
            
            return this.PayEvnt0002EmpAllowanceItemManager.GetPayEvnt0002EmpAllowanceItemDetails(idPayEvntEmp);
        }

        public List<PayEvnt0002EmpAllowanceItemView> GetPayEvnt0002EmpAllowanceItemList(int idPayEvntEmp)
        {
            return this.PayEvnt0002EmpAllowanceItemManager.GetPayEvnt0002EmpAllowanceItemList(idPayEvntEmp);
        }
    }
}
