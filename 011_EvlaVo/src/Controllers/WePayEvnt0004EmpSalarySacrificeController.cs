/*
 * Reads the salary sacrifice records of one employee income stream through a manager bound to a
 * single NHibernate session. The context-taking constructor creates a session factory, opens a
 * session from it and gives the session to the manager. The getter only delegates. Dispose rolls
 * back any active transaction and then closes the session and the factory this instance owns.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpSalarySacrificeController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        /// <summary>
        /// Built per instance, so disposing this controller only closes its own factory.
        /// </summary>
        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpSalarySacrificeManager WePayEvnt0004EmpSalarySacrificeManager;
        public readonly ISession Session;
        
        /// <summary>
        /// Sets nothing, so the getter throws NullReferenceException on an instance built this way.
        /// </summary>
        public WePayEvnt0004EmpSalarySacrificeController()
        {
        }

        public WePayEvnt0004EmpSalarySacrificeController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpSalarySacrificeManager = new WePayEvnt0004EmpSalarySacrificeManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // Rolling back first keeps uncommitted work from remaining open after the session
                // closes.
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

            // With the manager cleared, calls made after Dispose fail at once.
            WePayEvnt0004EmpSalarySacrificeManager = null;
        }

        /// <summary>
        /// Called once per income stream with that stream's idPayEvnt0004EmpIncomeStream.
        /// </summary>
        public List<PayEvnt0004EmpSalarySacrificeView> GetWePayEvnt0004EmpSalarySacrificeList(int idStp2PayEvntEmpIncomeStream)
        {
            return WePayEvnt0004EmpSalarySacrificeManager.GetWePayEvnt0004EmpSalarySacrificeList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
