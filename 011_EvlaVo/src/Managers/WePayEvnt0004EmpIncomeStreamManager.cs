/*
 * Lists the income streams of one employee row from Stp2PayEvntEmpIncomeStream, mapped onto
 * PayEvnt0004EmpIncomeStreamView. Their Ids are the values that several other managers here take
 * as an income stream filter.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpIncomeStreamManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpIncomeStreamManager(ISession session)
        {
            _session = session;
        }

        public List<PayEvnt0004EmpIncomeStreamView> GetWePayEvnt0004EmpIncomeStreamList(int idPayEvntEmp)
        {
            // ForeignTaxPaidAmount and ExemptForeignIncomeAmount are selected as NULL rather than
            // read from the table, so those view properties never carry stored values. Rows have
            // no ORDER BY.
            string queryText =
                @"SELECT Id as idPayEvnt0004EmpIncomeStream, Stp2PayEvntEmpID, IncomeStreamTypeCode, CountryCode, PaygwAmount, Null as ForeignTaxPaidAmount, Null as ExemptForeignIncomeAmount, GrossAmount, OvertimeAmount, BonusesAndCommissionsAmount, DirectorsFeesAmount, CdepAmount from Stp2PayEvntEmpIncomeStream WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpIncomeStreamView))
                .SetParameter("pIdStp2PayEvntEmp", idPayEvntEmp).List<PayEvnt0004EmpIncomeStreamView>().ToList();
        }
    }
}
