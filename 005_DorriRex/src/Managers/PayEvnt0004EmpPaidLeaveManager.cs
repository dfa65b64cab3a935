/*
 * Lists the paid leave rows of one employee income stream through SQL text from ResourceHelper,
 * mapping each row to PayEvnt0004EmpPaidLeaveView. The income stream id is sent as
 * piStp2PayEvntEmpIncomeStreamID.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpPaidLeaveManager
    {

        private readonly ISession _session;

        public PayEvnt0004EmpPaidLeaveManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpPaidLeaveView> GetPayEvnt0004EmpPaidLeaveList(int idStp2PayEvntEmpIncomeStream)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpPaidLeave;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpPaidLeaveView))
                .SetParameter("piStp2PayEvntEmpIncomeStreamID", idStp2PayEvntEmpIncomeStream)
                .List<PayEvnt0004EmpPaidLeaveView>();
            // Empty list when the income stream has no paid leave rows.
            return results.ToList();
        }
    }
}
