/*
 * Returns a list of view rows for an integer employee pay-event id through a manager that shares
 * one NHibernate session. The context constructor builds a session factory from the given context,
 * opens a session from it and hands that session to the manager. Lookups then go through the
 * manager, and Dispose ends the session.
 */
using System.Collections.Generic;
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Controllers
{
    public class PayEvnt0004EmpSuperEntitlementYtdController
    {
        public readonly MeridianDbContext MeridianDbContext;
        public NHibernate.ISessionFactory MeridianContext;
        public PayEvnt0004EmpSuperEntitlementYtdManager PayEvnt0004EmpSuperEntitlementYtdManager;
        public readonly NHibernate.ISession Session;

        /// <summary>
        /// Every field stays null here, so Dispose skips the session steps.
        /// </summary>
        public PayEvnt0004EmpSuperEntitlementYtdController()
        {

        }

        public PayEvnt0004EmpSuperEntitlementYtdController(MeridianDbContext meridianDbContext)
        {
            MeridianDbContext = meridianDbContext;
            MeridianContext = Helper.CreatePayrollSession(MeridianDbContext);
            Session = MeridianContext.OpenSession();
            PayEvnt0004EmpSuperEntitlementYtdManager = new PayEvnt0004EmpSuperEntitlementYtdManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var trans = Session.GetCurrentTransaction();
                // An active transaction is rolled back before the session closes, so its
                // uncommitted changes are discarded.
                if (trans != null && trans.IsActive)
                {
                    trans.Rollback();
                }
                Session.Close();
                Session.Dispose();
            }

            PayEvnt0004EmpSuperEntitlementYtdManager = null;
        }

        /// <summary>
        /// Only works on an instance built with a context, since only that constructor creates the
        /// manager.
        /// </summary>
        public List<PayEvnt0004EmpSuperEntitlementYtdView> GetPayEvnt0004EmpSuperEntitlementYtdList(int idStp2PayEvntEmp)
        {
            return PayEvnt0004EmpSuperEntitlementYtdManager.GetPayEvnt0004EmpSuperEntitlementYtdList(idStp2PayEvntEmp);
        }
    }
}
