using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Wraps one session over PAYEVNT 0004 employee super entitlement (year to date) records, read per employee record.
    /// </summary>
    public class WePayEvnt0004EmpSuperEntitlementYtdController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpSuperEntitlementYtdManager WePayEvnt0004EmpSuperEntitlementYtdManager;
        public readonly ISession Session;

        /// <summary>
        /// Opens its own session factory and session, released by Dispose.
        /// </summary>
        public WePayEvnt0004EmpSuperEntitlementYtdController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpSuperEntitlementYtdManager = new WePayEvnt0004EmpSuperEntitlementYtdManager(Session);
        }

        /// <summary>
        /// Rolls back an open transaction before closing. The factory is closed after the session.
        /// </summary>
        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                if (currentTransaction != null && currentTransaction.IsActive)
                    currentTransaction.Rollback();

                Session.Close();
                Session.Dispose();
            }

            if (FenteVikContext != null)
            {
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            WePayEvnt0004EmpSuperEntitlementYtdManager = null;
        }

        /// <summary>
        /// The caller passes the employee record id here.
        /// </summary>
        public List<PayEvnt0004EmpSuperEntitlementYtdView> GetWePayEvnt0004EmpSuperEntitlementYtdList(int idPayEvnt)
        {
            return WePayEvnt0004EmpSuperEntitlementYtdManager.GetWePayEvnt0004EmpSuperEntitlementYtdList(idPayEvnt);
        }
    }
}
