/*
 * Looks up paid leave views for one income stream by forwarding to a manager on the session opened
 * in the context constructor. The session is opened before the manager is built, because the
 * manager receives it. GetEmpIncomeStreamList creates one instance per employee and disposes it
 * afterwards, which rolls back any active transaction, closes the session and clears the manager.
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
    public class PayEvnt0004EmpPaidLeaveController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpPaidLeaveManager PayEvnt0004EmpPaidLeaveManager;

        public readonly ISession Session;

        /// <summary>
        /// With this constructor the fields stay null, so only Dispose can run without a null
        /// manager.
        /// </summary>
        public PayEvnt0004EmpPaidLeaveController()
        {
        }

        public PayEvnt0004EmpPaidLeaveController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpPaidLeaveManager = new PayEvnt0004EmpPaidLeaveManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Rolling back first means an unfinished transaction ends without committing when
                // the session closes.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpPaidLeaveManager = null;
        }
        /// <summary>
        /// The ID passed is each stream's idPayEvnt0004EmpIncomeStream.
        /// </summary>
        public List<PayEvnt0004EmpPaidLeaveView> GetPayEvnt0004EmpPaidLeaveList(int idStp2PayEvntEmpIncomeStream)
        {
            return this.PayEvnt0004EmpPaidLeaveManager.GetPayEvnt0004EmpPaidLeaveList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
