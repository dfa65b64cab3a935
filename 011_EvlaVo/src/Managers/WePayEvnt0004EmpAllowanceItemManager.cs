/*
 * Lists the allowance items of one income stream from Stp2PayEvntEmpAllowanceItem, mapping each
 * row onto PayEvnt0004EmpAllowanceItemView with raw SQL.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpAllowanceItemManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Filters on Stp2PayEvntEmpIncomeStreamID. There is no ORDER BY, so row order is whatever
        /// the database returns, and no match gives an empty list.
        /// </summary>
        public List<PayEvnt0004EmpAllowanceItemView> GetWePayEvnt0004EmpAllowanceItemList(int idStp2PayEvntEmpIncomeStream)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpAllowanceItem, Stp2PayEvntEmpIncomeStreamID, AllowanceTypeCode, OtherAllowanceTypeDescription, PayeeAllowanceAmount from Stp2PayEvntEmpAllowanceItem WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpAllowanceItemView))
                .SetParameter("pIdStp2PayEvntEmpIncomeStream", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpAllowanceItemView>().ToList();
        }
    }
}
