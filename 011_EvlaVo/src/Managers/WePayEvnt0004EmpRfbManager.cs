/*
 * Reads Stp2PayEvntEmpRFB rows, either one by its own Id or all rows of one employee row by
 * Stp2PayEvntEmpID, mapped onto PayEvnt0004EmpRfbView.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpRfbManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpRfbManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Primary-key lookup: returns the matching row, or null when the Id is unknown.
        /// </summary>
        public PayEvnt0004EmpRfbView GetWePayEvnt0004EmpRfbDetails(int idPayEvntEmpRfb)
        {
            string queryText =
                @"SELECT Id as idPayEvnt0004EmpRfb, Stp2PayEvntEmpID, RfbExemptionStatusCode, PayeeRfbAmount from Stp2PayEvntEmpRFB WHERE Id = :pIdPayEvntEmpRfb";

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpRfbView))
                .SetParameter("pIdPayEvntEmpRfb", idPayEvntEmpRfb);

            IList<PayEvnt0004EmpRfbView> rfbs = query.List<PayEvnt0004EmpRfbView>();

            return !rfbs.Any() ? null : rfbs.First();
        }

        /// <summary>
        /// The argument is compared with Stp2PayEvntEmpID, not an income stream id. There is no
        /// ORDER BY, and an employee row without Rfb rows gets an empty list.
        /// </summary>
        public List<PayEvnt0004EmpRfbView> GetWePayEvnt0004EmpRfbList(int idPayEvntEmp)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpRfb, Stp2PayEvntEmpID, RfbExemptionStatusCode, PayeeRfbAmount from Stp2PayEvntEmpRFB WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpRfbView))
                .SetParameter("pIdStp2PayEvntEmp", idPayEvntEmp).List<PayEvnt0004EmpRfbView>().ToList();
        }
    }
}
