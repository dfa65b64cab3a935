using System;
using NHibernate;
using WebApiViewModels.FenteVikParyollViewModels;
using EvlaVo.Managers;
using EvlaVo.Utils;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Controller class for the BranelorLogsError NHibernate object
    /// </summary>
    public class WeBranelorLogsErrorController : IDisposable
    {
        public readonly FenteVikDbContext FenteVikDbContext;
        public ISessionFactory FenteVikContext;
        public WeBranelorLogsErrorManager BranelorLogsErrorManager;
        public readonly ISession Session;

        // constructor used by the WebApi
        public WeBranelorLogsErrorController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            // Builds a new session factory for every controller; Dispose closes both the factory
            // and the session.
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            Session = FenteVikContext.OpenSession();
            BranelorLogsErrorManager = new WeBranelorLogsErrorManager(Session);
        }

        /// <summary>
        /// Dispose method, to clean up the DB connections
        /// </summary>
        public void Dispose()
        {
            // Any transaction still active is rolled back, so uncommitted work is dropped on
            // dispose.
            if(Session != null)
            {
                var transaction = Session.GetCurrentTransaction();
                if (transaction != null && transaction.IsActive)
                    transaction.Rollback();
                Session.Close();
                Session.Dispose();
            }
            if (FenteVikContext != null)
            {
                FenteVikContext.Close();
                FenteVikContext.Dispose();
            }

            // Any later call to PostBranelorErrorMessage after Dispose throws on the null manager.
            BranelorLogsErrorManager = null;
        }

        /// <summary>
        /// This adds a new entry to the BranelorLogsError data table with the datetime and the given message to log these errors with a time reference.
        /// </summary>
        /// <param name="cmdLineParams">The BRANELOR params sent to the BRANELOR.exe to invoke the API</param>
        /// <param name="errorMessage">The message to log</param>
        /// <param name="callType">The context of the API call for managing multiple branelor calls</param>
        public void PostBranelorErrorMessage(string cmdLineParams, string errorMessage, string callType)
        {
            var branelorLogsError = new BranelorLogsErrorView
            {
                BranelorParams = cmdLineParams,
                BranelorLogsDateTime = DateTime.Now,
                ErrorMessage = errorMessage,
                CallType = callType,
            };
            BranelorLogsErrorManager.PostBranelorLogsErrorMessage(branelorLogsError);
        }

    }
}
