using System;
using WebApiViewModels.SbrViewModels;
using EvlaVo.Managers;
using EvlaVo.Utils;
using NHibernate;
using System.Collections.Generic;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Controller class for the WePayEvnt0003Emp NHibernate object
    /// </summary>
    public class WePayEvnt0003EmpController : IDisposable
    {
        public readonly FenteVikDbContext FenteVikDbContext;
        public ISessionFactory FenteVikContext;
        public WePayEvnt0003EmpManager WePayEvnt0003EmpManager;
        public readonly ISession Session;

        /// <summary>
        /// Leaves the session and manager null; only the context constructor gives a usable
        /// instance.
        /// </summary>
        public WePayEvnt0003EmpController()
        {
        }

        // Constructor used by the WebApi
        public WePayEvnt0003EmpController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            // Opens its own factory and session, released only by Dispose.
            Session = FenteVikContext.OpenSession();
            WePayEvnt0003EmpManager = new WePayEvnt0003EmpManager(Session);
        }

        /// <summary>
        /// Dispose method, to clean up the DB connections
        /// </summary>
        public void Dispose()
        {
            if (Session != null)
            {
                // An active transaction is rolled back, so uncommitted work is dropped.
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

            WePayEvnt0003EmpManager = null;
        }

        /// <summary>
        /// This gets the DB object by id and converts into a data entities object
        /// </summary>
        /// <param name="idPayEvnt">The ID of the PayEvntEmp object</param>
        /// <returns>The PayEvnt0003EmpView with PayEvnt0003Emp header data</returns>
        public PayEvnt0003EmpView GetWePayEvntEmpDetails(int idPayEvnt)
        {
            return WePayEvnt0003EmpManager.GetWePayEvntEmpDetails(idPayEvnt);
        }

        /// <summary>
        /// This gets the DB object by location and converts into a data entities object
        /// </summary>
        /// <param name="idPayEvnt">The ID of the PayEvntEmp object</param>
        /// <param name="position">The ID of the PayEvnt object</param>
        /// <returns>PayEvnt0003EmpView</returns>
        public PayEvnt0003EmpView GetWePayEvnt0003EmpByLocation(int idPayEvnt, int position)
        {
            return WePayEvnt0003EmpManager.GetWePayEvnt0003EmpByLocation(idPayEvnt, position);
        }

        /// <summary>
        /// This saves the given message to transmission status field of the WePayEvnt0003Emp object with the given entity ID if it exists
        /// </summary>
        /// <param name="payEvntEmpId">The WePayEvnt0003Emp entity ID</param>
        /// <param name="message">The message to be stored</param>
        public void SaveWePayEvntEmp0003Message(int payEvntEmpId, string message)
        {
            // The id is the pay event employee id, as parsed from the gateway Location value.
            WePayEvnt0003EmpManager.SavePayEvntEmp0003Message(payEvntEmpId, message);
        }

        /// <summary>
        /// This gets the list of WePayEvnt0003Emp records for the given pay event
        /// </summary>
        /// <param name="idPayEvnt">The ID of the PayEvnt object</param>
        /// <returns>WePayEvnt0003EmpView list of the summary data for the WePayEvnt0003Emp objects</returns>
        public List<PayEvnt0003EmpView> GetWePayEvnt0003EmpList(int idPayEvnt)
        {
            return WePayEvnt0003EmpManager.GetWePayEvnt0003EmpList(idPayEvnt);
        }
    }
}
