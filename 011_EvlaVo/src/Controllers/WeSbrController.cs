using System;
using NHibernate;
using EvlaVo.Managers;
using EvlaVo.Utils;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Reads SBR lodgement headers and saves a header together with a new connection row; opens
    /// its own session factory and session, released by Dispose.
    /// </summary>
    public class WeSbrController : IDisposable
    {
        public readonly FenteVikDbContext fenteVikDbContext;
        public ISessionFactory FenteVikContext;
        public WeSbrManager WeSbrManager;
        public readonly ISession Session;

        public WeSbrController(FenteVikDbContext fenteVikDbContext)
        {
            this.fenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(this.fenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            WeSbrManager = new WeSbrManager(Session);
        }

        /// <summary>
        /// Rolls back an active transaction, then closes the session before its factory.
        /// </summary>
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

            WeSbrManager = null;
        }

        public SbrHeader GetSbrHeaderById(int id)
        {
            return WeSbrManager.GetSbrHeaderById(id);
        }

        public SbrConnection PostSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            return WeSbrManager.PostSbrConnection(sbrHeader, sbrConnection);
        }
    }
}
