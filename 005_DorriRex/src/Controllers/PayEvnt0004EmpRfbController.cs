/*
 * Looks up Rfb views for one employee row through a manager that works on this object's single
 * session. The context constructor opens the session and builds the manager over it.
 * PayEvnt0004Controller keeps one instance for all employees of an event and disposes it in a
 * finally block, which rolls back any active transaction and closes the session.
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
    public class PayEvnt0004EmpRfbController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpRfbManager PayEvnt0004EmpRfbManager;

        public readonly ISession Session;

        /// <summary>
        /// Opens nothing, so Dispose skips the session steps and the lookup has no manager.
        /// </summary>
        public PayEvnt0004EmpRfbController()
        {
        }

        public PayEvnt0004EmpRfbController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpRfbManager = new PayEvnt0004EmpRfbManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Any active transaction is rolled back so disposal never commits pending work.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpRfbManager = null;
        }
        /// <summary>
        /// The shown caller passes an employee row ID, idPayEvnt0004Emp, despite the parameter
        /// name.
        /// </summary>
        public List<PayEvnt0004EmpRfbView> GetPayEvnt0004EmpRfbList(int idPayEvnt)
        {
            return this.PayEvnt0004EmpRfbManager.GetPayEvnt0004EmpRfbList(idPayEvnt);
        }
    }
}
