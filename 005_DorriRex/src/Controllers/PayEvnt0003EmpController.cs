/*
 * Reads employee rows of a pay event, as a single view, as a list, or by position, by forwarding
 * each call to a manager bound to the one session this object opens. Construction with a context
 * opens the session and creates the manager in that order. Dispose rolls back any active
 * transaction, closes the session and drops the manager.
 */
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;
using DorriRex.Managers;
using DorriRex.Utils;

namespace DorriRex.Controllers
{
    public class PayEvnt0003EmpController
    {
        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0003EmpManager PayEvnt0003EmpManager;

        public readonly ISession Session;

        /// <summary>
        /// With this constructor the session and manager stay null, so Dispose does nothing and
        /// each Get method has no manager to call.
        /// </summary>
        public PayEvnt0003EmpController()
        {
        }

        public PayEvnt0003EmpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0003EmpManager = new PayEvnt0003EmpManager(this.Session);
        }

        public void Dispose()
        {
            if (this.Session != null)
            {
                // Rolling back first means an unfinished transaction on this session ends without
                // being committed when the session closes.
                var transaction = this.Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                {
                    transaction.Rollback();
                }

                this.Session.Close();
                this.Session.Dispose();
            }

            this.PayEvnt0003EmpManager = null;
        }
        public PayEvnt0003EmpView GetPayEvnt0003EmpDetails(int idPayEvnt)
        {
            return this.PayEvnt0003EmpManager.GetPayEvnt0003EmpDetails(idPayEvnt);
        }
        public List<PayEvnt0003EmpView> GetPayEvnt0003EmpList(int idPayEvnt)
        {
            return this.PayEvnt0003EmpManager.GetPayEvnt0003EmpList(idPayEvnt);
        }

        /// <summary>
        /// Both idPayEvnt and position are passed on unchanged; the manager decides how position
        /// selects a row.
        /// </summary>
        public PayEvnt0003EmpView GetPayEvnt0003EmpByLocation(int idPayEvnt, int position)
        {
            return this.PayEvnt0003EmpManager.GetPayEvnt0003EmpByLocation(idPayEvnt, position);
        }
    }
}
