/*
 * Lists the lump sum payment rows of one employee income stream by running SQL text from
 * ResourceHelper on the injected session and mapping each row to PayEvnt0004EmpLumpSumPaymentView.
 * The key is an income stream id passed as piStp2PayEvntEmpIncomeStreamID, not an employee or pay
 * event id.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpLumpSumPaymentManager
    {
        private readonly ISession _session;

        public PayEvnt0004EmpLumpSumPaymentManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpLumpSumPaymentView> GetPayEvnt0004EmpLumpSumPaymentList(int idStp2PayEvntEmpIncomeStream)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpLumpSumPayment;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpLumpSumPaymentView))
                .SetParameter("piStp2PayEvntEmpIncomeStreamID", idStp2PayEvntEmpIncomeStream)
                .List<PayEvnt0004EmpLumpSumPaymentView>();
            // Empty list when the income stream has no lump sum rows.
            return results.ToList();
        }
    }
}
