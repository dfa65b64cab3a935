/*
 * Reads the deduction item rows of one pay event employee by running SQL text from ResourceHelper
 * on the injected session and mapping each row to PayEvnt0002EmpDeductionItemView. Both methods
 * send the same piPayEvntEmpID query. The details method keeps the first row and the list method
 * keeps them all.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0002EmpDeductionItemManager
    {
        private readonly ISession _session;

        public PayEvnt0002EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpDeductionItemView GetPayEvnt0002EmpDeductionItemDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpDeductionItem;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpDeductionItemView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpDeductionItemView>();
            // No matching rows gives null rather than an exception. When several rows match, only
            // the first in query order is returned.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0002EmpDeductionItemView> GetPayEvnt0002EmpDeductionItemList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpDeductionItem;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpDeductionItemView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpDeductionItemView>();
            // Returns an empty list, not null, when the employee has no deduction rows.
            return results.ToList();
        }
    }
}
