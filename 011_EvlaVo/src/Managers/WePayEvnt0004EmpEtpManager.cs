/*
 * Lists the Etp rows of one income stream from Stp2PayEvntEmpEtp, mapped onto
 * PayEvnt0004EmpEtpView through raw SQL.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpEtpManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpEtpManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Filters on Stp2PayEvntEmpIncomeStreamID with no ORDER BY, so order is up to the
        /// database. An income stream with no rows yields an empty list.
        /// </summary>
        public List<PayEvnt0004EmpEtpView> GetWePayEvnt0004EmpEtpList(int idStp2PayEvntEmpIncomeStream)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpEtp, Stp2PayEvntEmpIncomeStreamID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent, PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from Stp2PayEvntEmpEtp WHERE Stp2PayEvntEmpIncomeStreamID = :pIdStp2PayEvntEmpIncomeStream";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpEtpView))
                .SetParameter("pIdStp2PayEvntEmpIncomeStream", idStp2PayEvntEmpIncomeStream).List<PayEvnt0004EmpEtpView>().ToList();
        }
    }
}
