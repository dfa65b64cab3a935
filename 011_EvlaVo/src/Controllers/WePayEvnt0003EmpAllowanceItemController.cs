using WebApiViewModels.SbrViewModels;
using EvlaVo.Managers;
using EvlaVo.Utils;
using NHibernate;
using System.Collections.Generic;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Controller class for the WePayEvnt0003EmpAllowanceItem NHibernate object
    /// </summary>
    public class WePayEvnt0003EmpAllowanceItemController
    {
        public readonly FenteVikDbContext FenteVikDbContext;
        public ISessionFactory FenteVikContext;
        public WePayEvnt0003EmpAllowanceItemManager WePayEvnt0003EmpAllowanceItemManager;
        public readonly ISession Session;

        /// <summary>
        /// Leaves the session and manager null; only the context constructor gives a usable
        /// instance.
        /// </summary>
        public WePayEvnt0003EmpAllowanceItemController() { }

        // Constructor used by the WebApi
        public WePayEvnt0003EmpAllowanceItemController(FenteVikDbContext fenteVikDbContext)
        {
            FenteVikDbContext = fenteVikDbContext;
            FenteVikContext = WeHelper.CreateSessionFactory(FenteVikDbContext);
            // Opens its own factory and session, released only by Dispose.
            Session = FenteVikContext.OpenSession();
            WePayEvnt0003EmpAllowanceItemManager = new WePayEvnt0003EmpAllowanceItemManager(Session);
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
            WePayEvnt0003EmpAllowanceItemManager = null;
        }

        /// <summary>
        /// This gets the DB object by id and converts into a data entities object
        /// </summary>
        /// <param name="idPayEvntEmpAllowanceItem">The ID of the PayEvntEmpAllowanceItem object</param>
        /// <returns>The PayEvnt0003EmpAllowanceItemView with PayEvnt0003EmpAllowanceItem header data</returns>
        public PayEvnt0003EmpAllowanceItemView GetWePayEvntEmpAllowanceItemDetails(int idPayEvntEmpAllowanceItem)
        {
            return WePayEvnt0003EmpAllowanceItemManager.GetWePayEvntEmpAllowanceItemDetails(idPayEvntEmpAllowanceItem);
        }

        /// <summary>
        /// This gets the list of WePayEvnt0003EmpAllowanceItem objects for the given PayEvntEmp
        /// </summary>
        /// <param name="idPayEvntEmp">The PayEvntEmp entity ID</param>
        /// <returns>WePayEvnt0003EmpAllowanceItemView list of the summary data for the PayEvnt0003EmpAllowanceItem objects</returns>
        public List<PayEvnt0003EmpAllowanceItemView> GetWePayEvnt0003EmpAllowanceItemList(int idPayEvntEmp)
        {
            return WePayEvnt0003EmpAllowanceItemManager.GetWePayEvnt0003EmpAllowanceItemList(idPayEvntEmp);
        }
    }
}
