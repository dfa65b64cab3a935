/*
 * Lists the super entitlement year-to-date rows of one employee through SQL text from
 * ResourceHelper, mapped onto PayEvnt0004EmpSuperEntitlementYtdView. Unlike the other income
 * stream lists, this one is keyed by the employee id, passed as piStp2PayEvntEmpID.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpSuperEntitlementYtdManager
    {

        private readonly ISession _session;

        public PayEvnt0004EmpSuperEntitlementYtdManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpSuperEntitlementYtdView> GetPayEvnt0004EmpSuperEntitlementYtdList(int idStp2PayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpSuperEntitlementYtd;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpSuperEntitlementYtdView))
                .SetParameter("piStp2PayEvntEmpID", idStp2PayEvntEmp)
                .List<PayEvnt0004EmpSuperEntitlementYtdView>();
            // Empty list when the employee has no rows.
            return results.ToList();
        }
    }
}
