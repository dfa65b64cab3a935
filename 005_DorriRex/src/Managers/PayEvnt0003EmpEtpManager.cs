/*
 * Fetches PayEvnt0003EmpEtpView rows for one employee id from the PvAPIPayEvnt0003EmpEtp SQL,
 * binding piPayEvntEmpID, on a session the caller owns. A single-row method and a list method
 * share that query.
 */
using System.Collections.Generic;
using System.Linq;
using DorriRex.Utils;
using NHibernate;
using NHibernate.Transform;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.Utils;

namespace DorriRex.Managers
{
    public class PayEvnt0003EmpEtpManager
    {
        readonly ISession _session;

        public PayEvnt0003EmpEtpManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// First row in the order the query returns, or null for an empty result.
        /// </summary>
        public PayEvnt0003EmpEtpView GetPayEvnt0003EmpEtpDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpEtp;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpEtpView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpEtpView>();

            if (!records.Any())
            {
                return null;
            }
            
            return records.First();
        }

        /// <summary>
        /// Empty list, never null, when no rows match.
        /// </summary>
        public List<PayEvnt0003EmpEtpView> GetPayEvnt0003EmpEtpList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpEtp;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpEtpView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpEtpView>();

            return records.ToList();
        }
    }
}
