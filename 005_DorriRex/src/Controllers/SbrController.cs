/*
 * Wraps SBR header and connection storage behind a manager bound to one NHibernate session opened
 * per controller instance. Callers fetch headers (outstanding ones by service type and retry
 * interval, or one by id), list a header's connection records, and post a new connection together
 * with its header. The session stays open until Dispose rolls back any active transaction and
 * closes it.
 */
using DorriRex.Managers;
using DorriRex.Utils;
using NHibernate;
using System;
using System.Collections.Generic;
using WebApiViewModels.PayrollViewModels;

namespace DorriRex.Controllers
{
    /// <summary>
    /// Implements IDisposable, so callers can wrap it in a using block.
    /// </summary>
    public class SbrController:IDisposable
    {

        public readonly MeridianDbContext MeridianDbContext;

        public ISessionFactory MeridianContext;

        public SbrManager sbrManager;

        public readonly ISession Session;

        /// <summary>
        /// Leaves the session and manager null, so only Dispose is harmless on an instance built
        /// this way.
        /// </summary>
        public SbrController()
		{

        }

        public SbrController(MeridianDbContext meridianDbContext)
        {
            this.MeridianDbContext = meridianDbContext;
            this.MeridianContext = Helper.CreatePayrollSession(this.MeridianDbContext);
            this.Session = this.MeridianContext.OpenSession();
            this.sbrManager = new SbrManager(this.Session);
        }

        public void Dispose()
        {

            if (Session != null)
            {
                if (Session.GetCurrentTransaction() != null && Session.GetCurrentTransaction().IsActive)
                {
                    Session.GetCurrentTransaction().Rollback();
                }
                Session.Close();
                Session.Dispose();
            }
            this.sbrManager = null;
        }
        public List<SbrHeader> GetOutstandingSbrHeader(string serviceType, int retrySeconds)
        {
            return this.sbrManager.GetOutstandingSbrHeader(serviceType, retrySeconds);
        }

        public SbrHeader GetSbrHeaderById(int id)
        {
            return this.sbrManager.GetSbrHeaderById(id);
        }

        public List<SbrConnection> GetSbrConnections(int idSbrHeader)
        {
            return this.sbrManager.GetSbrConnections(idSbrHeader);
        }
        /// <summary>
        /// SuperChoiceController changes the header's fields first and passes the header here
        /// together with the new connection record.
        /// </summary>
        public SbrConnection PostSbrConnection(SbrHeader sbrHeader, SbrConnection sbrConnection)
        {
            return this.sbrManager.PostSbrConnection(sbrHeader, sbrConnection);
        }
    }
}
