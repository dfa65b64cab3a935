/*
 * Reads deduction item rows for one employee id by running the PvAPIPayEvnt0003EmpDeductionItem
 * SQL with piPayEvntEmpID on an injected session, mapping each row to
 * PayEvnt0003EmpDeductionItemView. Both methods run the same query and differ only in how many
 * rows they hand back.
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
    public class PayEvnt0003EmpDeductionItemManager
    {
        readonly ISession _session;

        public PayEvnt0003EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Loads every matching row, then returns the first as ordered by the query, or null when
        /// there are none.
        /// </summary>
        public PayEvnt0003EmpDeductionItemView GetPayEvnt0003EmpDeductionItemDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpDeductionItem;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpDeductionItemView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpDeductionItemView>();

            if (!records.Any())
            {
                return null;
            }
            
            return records.First();
        }

        /// <summary>
        /// All matching rows in a new list; the list is empty when the id has no rows.
        /// </summary>
        public List<PayEvnt0003EmpDeductionItemView> GetPayEvnt0003EmpDeductionItemList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0003EmpDeductionItem;
            var records = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0003EmpDeductionItemView)).SetParameter("piPayEvntEmpID", idPayEvntEmp).List<PayEvnt0003EmpDeductionItemView>();

            return records.ToList();
        }
    }
}
