/*
 * Reads the Rfb rows of one employee through SQL text from ResourceHelper, passing the employee id
 * as piStp2PayEvntEmpID and mapping each row to PayEvnt0004EmpRfbView. The details and list
 * methods run the same query. One returns the first row and the other returns every row.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpRfbManager
    {

        private readonly ISession _session;

        public PayEvnt0004EmpRfbManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0004EmpRfbView GetPayEvnt0004EmpRfbDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpRfb;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpRfbView))
                .SetParameter("piStp2PayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0004EmpRfbView>();
            // Null when nothing matches. When several rows match, only the first is kept.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0004EmpRfbView> GetPayEvnt0004EmpRfbList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpRfb;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpRfbView))
                .SetParameter("piStp2PayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0004EmpRfbView>();
            // Empty list when the employee has no Rfb rows.
            return results.ToList();
        }
    }
}
