/*
 * Lists the super entitlement Ytd rows of one employee row from Stp2PayEvntEmpSuperEntitlementYTD,
 * mapped onto PayEvnt0004EmpSuperEntitlementYtdView through raw SQL.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpSuperEntitlementYtdManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpSuperEntitlementYtdManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// The argument is compared with Stp2PayEvntEmpID, not an income stream id. There is no
        /// ORDER BY, and an empty list comes back when nothing matches.
        /// </summary>
        public List<PayEvnt0004EmpSuperEntitlementYtdView> GetWePayEvnt0004EmpSuperEntitlementYtdList(int idPayEvntEmp)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpSuperEntitlementYtd, Stp2PayEvntEmpID, SuperEntitlementTypeCode, SuperEntitlementAmount from Stp2PayEvntEmpSuperEntitlementYTD WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpSuperEntitlementYtdView))
                .SetParameter("pIdStp2PayEvntEmp", idPayEvntEmp).List<PayEvnt0004EmpSuperEntitlementYtdView>().ToList();
        }
    }
}
