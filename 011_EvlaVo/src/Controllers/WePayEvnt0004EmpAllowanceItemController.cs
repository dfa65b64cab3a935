/*
 * Reads the allowance items recorded under one employee income stream through a manager bound to a
 * single NHibernate session. The context-taking constructor builds a session factory, opens a
 * session and gives it to the manager. The getter delegates to that manager. Dispose rolls back an
 * active transaction and closes the session and the factory.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0004EmpAllowanceItemController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0004EmpAllowanceItemManager WePayEvnt0004EmpAllowanceItemManager;
        public readonly ISession Session;

        /// <summary>
        /// Sets no fields, so calling the getter on an instance built this way throws
        /// NullReferenceException.
        /// </summary>
        public WePayEvnt0004EmpAllowanceItemController()
        {
        }

        public WePayEvnt0004EmpAllowanceItemController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            // The session is opened before the manager is created because the manager needs it as
            // its only argument.
            Session = FenteVikContext.OpenSession();
            WePayEvnt0004EmpAllowanceItemManager = new WePayEvnt0004EmpAllowanceItemManager(Session);
        }

        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
                // An open transaction is rolled back so the session does not close with
                // uncommitted work.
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

            WePayEvnt0004EmpAllowanceItemManager = null;
        }

        /// <summary>
        /// In ReadPayEvntFromPayEventId's helper, this receives an income stream's
        /// idPayEvnt0004EmpIncomeStream and is called once per stream.
        /// </summary>
        public List<PayEvnt0004EmpAllowanceItemView> GetWePayEvnt0004EmpAllowanceItemList(int idStp2PayEvntEmpIncomeStream)
        {
            return WePayEvnt0004EmpAllowanceItemManager.GetWePayEvnt0004EmpAllowanceItemList(idStp2PayEvntEmpIncomeStream);
        }
    }
}
