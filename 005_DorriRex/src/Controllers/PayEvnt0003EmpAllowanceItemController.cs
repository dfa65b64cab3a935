/*
 * Looks up allowance item views for one employee row of a pay event by passing each call straight
 * to a manager that works on this object's session. The context constructor creates a session
 * factory, opens one session from it and builds the manager over that session. Dispose ends the
 * session, so lookups work only between construction and disposal.
 */
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using DorriRex.Utils;

namespace DorriRex.Controllers
{
    public class PayEvnt0003EmpAllowanceItemController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0003EmpAllowanceItemManager PayEvnt0003EmpAllowanceItemManager;

        public readonly ISession Session;

        /// <summary>
        /// This constructor leaves every field null, so Dispose skips the session steps and the
        /// lookup methods have no manager to call.
        /// </summary>
        public PayEvnt0003EmpAllowanceItemController()
        {
        }

        public PayEvnt0003EmpAllowanceItemController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            // The session must be opened before the manager is built, because the manager receives
            // it as its only argument.
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0003EmpAllowanceItemManager = new PayEvnt0003EmpAllowanceItemManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // A transaction still active at disposal is rolled back before the session is
                // closed, so pending work is discarded rather than written.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0003EmpAllowanceItemManager = null;
        }
        public PayEvnt0003EmpAllowanceItemView GAllowanceItemayEvnt0003EmpAllowanceItemDetails(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpAllowanceItemManager.GetPayEvnt0003EmpAllowanceItemDetails(idPayEvntEmp);
        }
        public List<PayEvnt0003EmpAllowanceItemView> GetPayEvnt0003EmpAllowanceItemList(int idPayEvntEmp)
        {
            return this.PayEvnt0003EmpAllowanceItemManager.GetPayEvnt0003EmpAllowanceItemList(idPayEvntEmp);
        }
    }
}
