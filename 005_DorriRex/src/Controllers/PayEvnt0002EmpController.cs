/*
 * Serves pay-event employee views looked up by pay event id, as a single record, a list or the one
 * at a given position, by forwarding to a manager that works on an NHibernate session opened from
 * a factory built in the constructor. Callers must call Dispose themselves to roll back any active
 * transaction and close that session, since the class does not implement IDisposable and cannot be
 * used in a using block.
 */
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Controllers
{
    public class PayEvnt0002EmpController
    {

        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public PayEvnt0002EmpManager PayEvnt0002EmpManager;

        public readonly ISession Session;

        /// <summary>
        /// With this constructor every field stays null: Dispose skips the session and any read
        /// throws NullReferenceException.
        /// </summary>
        public PayEvnt0002EmpController()
		{
		}

        public PayEvnt0002EmpController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.PayEvnt0002EmpManager = new PayEvnt0002EmpManager(this.Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                // Uncommitted work in the session is discarded on dispose rather than committed.
                if (Session.GetCurrentTransaction() != null && Session.GetCurrentTransaction().IsActive)
                {
                    Session.GetCurrentTransaction().Rollback();
                }
                Session.Close();
                Session.Dispose();
            }
            PayEvnt0002EmpManager = null;
        }

        public PayEvnt0002EmpView GetPayEvnt0002EmpDetails(int idPayEvnt)
        {
            return this.PayEvnt0002EmpManager.GetPayEvnt0002EmpDetails(idPayEvnt);
        }

        public List<PayEvnt0002EmpView> GetPayEvnt0002EmpList(int idPayEvnt)
        {
            return this.PayEvnt0002EmpManager.GetPayEvnt0002EmpList(idPayEvnt);
        }

        public PayEvnt0002EmpView GetPayEvnt0002EmpByLocation(int idPayEvnt, int position)
        {
            return this.PayEvnt0002EmpManager.GetPayEvnt0002EmpByLocation(idPayEvnt, position);
        }
    }
}
