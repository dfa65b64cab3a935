/*
 * Reads and annotates the employee records of a pay event through a manager that works on one
 * NHibernate session. The context-taking constructor builds a session factory, opens a session and
 * gives it to the manager. All four public methods delegate to that manager. The class implements
 * IDisposable, so it can sit in a using block. Dispose rolls back any active transaction and then
 * closes the session and the factory.
 */
using System;
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpController : IDisposable
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        /// <summary>
        /// Created per instance, so disposing this controller never closes a factory that another
        /// controller uses.
        /// </summary>
        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpManager WePayEvnt0004EmpManager;
        public readonly ISession Session;

        public WePayEvnt0004EmpController()
        {
        }

        public WePayEvnt0004EmpController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpManager = new WePayEvnt0004EmpManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // The rollback runs before Close, so pending uncommitted changes are discarded
                // rather than left open.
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

            // Once cleared, any later call throws NullReferenceException.
            WePayEvnt0004EmpManager = null;
        }

        /// <summary>
        /// ReadPayEvntFromPayEventId loops over this list. Its order decides the order of the child
        /// XML documents and of the collected ids.
        /// </summary>
        public List<PayEvnt0004EmpView> GetWePayEvnt0004EmpList(int idPayEvnt)
        {
            return WePayEvnt0004EmpManager.GetWePayEvnt0004EmpList(idPayEvnt);
        }

        public PayEvnt0004EmpView GetWePayEvnt0004EmpDetails(int idPayEvnt)
        {
            return WePayEvnt0004EmpManager.GetWePayEvnt0004EmpDetails(idPayEvnt);
        }

        /// <summary>
        /// Forwards both the event id and a position to the manager. How the position selects a
        /// record is decided there.
        /// </summary>
        public PayEvnt0004EmpView GetWePayEvnt0004EmpByLocation(int idPayEvnt, int position)
        {
            return WePayEvnt0004EmpManager.GetWePayEvnt0004EmpByLocation(idPayEvnt, position);
        }

        /// <summary>
        /// Passes the employee record id and the message text to the manager unchanged.
        /// </summary>
        public void SaveWePayEvntEmp0004Message(int payEvntEmpId, string message)
        {
            WePayEvnt0004EmpManager.SavePayEvntEmp0004Message(payEvntEmpId, message);
        }
    }
}
