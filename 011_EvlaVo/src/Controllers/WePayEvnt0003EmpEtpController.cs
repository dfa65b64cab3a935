/*
 * Reads the ETP records of a pay event employee through a manager bound to one NHibernate session.
 * The context-taking constructor creates a session factory, opens a session from it and passes
 * that session to the manager. The two getters delegate to the manager, and Dispose rolls back any
 * active transaction and then closes the session and the factory this instance created.
 */
using System.Collections.Generic;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    public class WePayEvnt0003EmpEtpController
    {
        public readonly FenteVikDbContext FenteVikDbContext;

        public ISessionFactory FenteVikContext;
        public WePayEvnt0003EmpEtpManager WePayEvnt0003EmpEtpManager;
        /// <summary>
        /// Readonly, so only the constructor can set it; it stays null after the parameterless
        /// constructor.
        /// </summary>
        public readonly ISession Session;
        
        public WePayEvnt0003EmpEtpController()
        {
        }

        public WePayEvnt0003EmpEtpController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            // The steps run in this order because the session needs the factory and the manager
            // needs the session as its only argument.
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WePayEvnt0003EmpEtpManager = new WePayEvnt0003EmpEtpManager(Session);
        }
        public void Dispose()
        {
            if (Session != null)
            {
                var currentTransaction = Session.GetCurrentTransaction();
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

            // With the manager cleared, any getter called after Dispose throws
            // NullReferenceException instead of reaching a closed session.
            WePayEvnt0003EmpEtpManager = null;
        }

        public PayEvnt0003EmpEtpView GetWePayEvntEmpEtpDetails(int idPayEvntEmpEtp)
        {
            return WePayEvnt0003EmpEtpManager.GetWePayEvntEmpEtpDetails(idPayEvntEmpEtp);
        }

        public List<PayEvnt0003EmpEtpView> GetWePayEvnt0003EmpEtpList(int idPayEvntEmp)
        {
            return WePayEvnt0003EmpEtpManager.GetWePayEvnt0003EmpEtpList(idPayEvntEmp);
        }
    }
}
