/*
 * Lists the salary sacrifice rows of one income stream from Stp2PayEvntEmpSalarySacrifice, mapped
 * onto PayEvnt0004EmpSalarySacrificeView through raw SQL.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpSalarySacrificeManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpSalarySacrificeManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Filters on Stp2PayEvntEmpIncomeStreamID with no ORDER BY, so row order is not fixed. An
        /// income stream with no rows gives an empty list.
        /// </summary>
        public List<PayEvnt0004EmpSalarySacrificeView> GetWePayEvnt0004EmpSalarySacrificeList(int idStp2PayEvntEmpIncomeStream)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpSalarySacrifice, Stp2PayEvntEmpIncomeStreamID, SalarySacrificeTypeCode, SalarySacrificeAmount from Stp2PayEvntEmpSalarySacrifice WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpSalarySacrificeView))
                .SetParameter("pIdStp2PayEvntEmpIncomeStream", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpSalarySacrificeView>().ToList();
        }
    }
}
