/*
 * Looks up lump sum payment views for one income stream through a manager that shares this
 * object's single session. The context constructor creates the session factory, opens the session
 * and hands it to the manager, in that order. GetEmpIncomeStreamList creates one instance per
 * employee and disposes it in a finally block, which rolls back any active transaction and closes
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
    public class PayEvnt0004EmpLumpSumPaymentController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpLumpSumPaymentManager PayEvnt0004EmpLumpSumPaymentManager;

        public readonly ISession Session;

        /// <summary>
        /// Nothing is opened here, so the lookup cannot reach a manager and Dispose has no session
        /// to close.
        /// </summary>
        public PayEvnt0004EmpLumpSumPaymentController()
        {
        }

        public PayEvnt0004EmpLumpSumPaymentController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpLumpSumPaymentManager = new PayEvnt0004EmpLumpSumPaymentManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // The rollback keeps an unfinished transaction's work from being written when the
                // session closes.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpLumpSumPaymentManager = null;
        }
        /// <summary>
        /// Receives the stream's idPayEvnt0004EmpIncomeStream and returns the manager's list as it
        /// comes.
        /// </summary>
        public List<PayEvnt0004EmpLumpSumPaymentView> GetPayEvnt0004EmpLumpSumPaymentList(int idStp2PayEvntEmpIncomeStream)
        {
            return this.PayEvnt0004EmpLumpSumPaymentManager.GetPayEvnt0004EmpLumpSumPaymentList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
