/*
 * Runs the PvAPIPayEvnt0003EmpAllowanceItem SQL through a session the caller supplies and owns,
 * binding piPayEvntEmpID and mapping each row to PayEvnt0003EmpAllowanceItemView with AddEntity.
 * One method returns the first row or null, and the other returns every row.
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
    public class PayEvnt0003EmpAllowanceItemManager
    {
        readonly ISession _session;

        public PayEvnt0003EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Fetches the full result and keeps the first row in the order the query returns; returns
        /// null when the query returns none.
        /// </summary>
        public PayEvnt0003EmpAllowanceItemView GetPayEvnt0003EmpAllowanceItemDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpAllowanceItem;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpAllowanceItemView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpAllowanceItemView>();

            if (!records.Any())
            {
                return null;
            }
            
            return records.First();
        }

        /// <summary>
        /// Returns an empty list, not null, when nothing matches.
        /// </summary>
        public List<PayEvnt0003EmpAllowanceItemView> GetPayEvnt0003EmpAllowanceItemList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpAllowanceItem;

            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpAllowanceItemView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpAllowanceItemView>();

            return records.ToList();
        }
    }
}
