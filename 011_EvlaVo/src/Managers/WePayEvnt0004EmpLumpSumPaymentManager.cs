/*
 * Lists the lump sum payments of one income stream from Stp2PayEvntEmpLumpSumPayment, mapped onto
 * PayEvnt0004EmpLumpSumPaymentView through raw SQL.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpLumpSumPaymentManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpLumpSumPaymentManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Filters on Stp2PayEvntEmpIncomeStreamID with no ORDER BY, so row order is not fixed. An
        /// income stream with no lump sums gives an empty list.
        /// </summary>
        public List<PayEvnt0004EmpLumpSumPaymentView> GetWePayEvnt0004EmpLumpSumPaymentList(int idStp2PayEvntEmpIncomeStream)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpLumpSumPayment, Stp2PayEvntEmpIncomeStreamID, LumpSumTypeCode, LumpSumFY, LumpSumPaymentAmount from Stp2PayEvntEmpLumpSumPayment WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpLumpSumPaymentView))
                .SetParameter("pIdStp2PayEvntEmpIncomeStream", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpLumpSumPaymentView>().ToList();
        }
    }
}
