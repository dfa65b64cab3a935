/*
 * Reads the employee rows of a pay event through a manager bound to the single session this object
 * opens. PayEvnt0004Controller builds one per ReadPayEvntFromPayEventId call and disposes it in
 * that method's finally block. Dispose rolls back any active transaction, closes the session and
 * drops the manager.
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
    public class PayEvnt0004EmpController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0004EmpManager PayEvnt0004EmpManager;

        public readonly ISession Session;

        /// <summary>
        /// Leaves session and manager null, so only Dispose can be called safely on an object made
        /// this way.
        /// </summary>
        public PayEvnt0004EmpController()
        {
        }

        public PayEvnt0004EmpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0004EmpManager = new PayEvnt0004EmpManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Any active transaction ends in a rollback here, so disposal never writes pending
                // work.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0004EmpManager = null;
        }
        /// <summary>
        /// The order of this list sets the order of childXmls and PayEvntEmpIDs built from it.
        /// </summary>
        public List<PayEvnt0004EmpView> GetPayEvnt0004EmpList(int idPayEvnt)
        {
            return this.PayEvnt0004EmpManager.GetPayEvnt0004EmpList(idPayEvnt);
        }
    }
}
