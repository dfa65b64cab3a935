/*
 * Reads the paid leave records of one employee income stream through a manager bound to one
 * NHibernate session. The context-taking constructor creates a session factory, opens a session
 * and hands it to the manager. The getter delegates to that manager. Dispose rolls back any active
 * transaction and then closes the session and the factory. The class does not implement
 * IDisposable, so callers must call Dispose explicitly.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpPaidLeaveController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpPaidLeaveManager WePayEvnt0004EmpPaidLeaveManager;
        /// <summary>
        /// Readonly, so it cannot be replaced after construction.
        /// </summary>
        public readonly ISession Session;
        
        public WePayEvnt0004EmpPaidLeaveController()
        {
        }

        public WePayEvnt0004EmpPaidLeaveController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpPaidLeaveManager = new WePayEvnt0004EmpPaidLeaveManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // The rollback before Close discards uncommitted changes instead of leaving them
                // pending.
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

            // Once cleared, any later call to the getter throws NullReferenceException.
            WePayEvnt0004EmpPaidLeaveManager = null;
        }

        /// <summary>
        /// The argument is an income stream id, passed once per stream by
        /// ReadPayEvntFromPayEventId's helper.
        /// </summary>
        public List<PayEvnt0004EmpPaidLeaveView> GetWePayEvnt0004EmpPaidLeaveList(int idStp2PayEvntEmpIncomeStream)
        {
            return WePayEvnt0004EmpPaidLeaveManager.GetWePayEvnt0004EmpPaidLeaveList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
