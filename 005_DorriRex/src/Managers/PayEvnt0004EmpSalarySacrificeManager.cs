/*
 * Lists the salary sacrifice rows of one employee income stream by running SQL text from
 * ResourceHelper on the injected session and mapping each row to
 * PayEvnt0004EmpSalarySacrificeView. The income stream id is sent as
 * piStp2PayEvntEmpIncomeStreamID.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0004EmpSalarySacrificeManager
    {
        private readonly ISession _session;

        public PayEvnt0004EmpSalarySacrificeManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpSalarySacrificeView> GetPayEvnt0004EmpSalarySacrificeList(int idStp2PayEvntEmpIncomeStream)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0004EmpSalarySacrifice;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0004EmpSalarySacrificeView))
                .SetParameter("piStp2PayEvntEmpIncomeStreamID", idStp2PayEvntEmpIncomeStream)
                .List<PayEvnt0004EmpSalarySacrificeView>();
            // Empty list when the income stream has no salary sacrifice rows.
            return results.ToList();
        }
    }
}
