/*
 * Reads ETP rows of a pay-event employee from EmpPayEvntEmpEtp with native SQL and maps them onto
 * PayEvnt0002EmpEtpView. One method looks up a row by its Id, and the other lists the rows of a
 * parent EmpPayEvntEmpID.
 */
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0002EmpEtpManager
    {
        private readonly ISession _session;

        public WePayEvnt0002EmpEtpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpEtpView GetWePayEvntEmpEtpDetails(int idPayEvntEmpEtp)
        {
            // This column list matches the one in the list query below. A column added to one
            // belongs in both, so the mapped views stay alike.
            string sql =
                @"SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE Id = :pIdPayEvntEmpEtp";

            // Returns the first row matching the Id, or null when there is none, so callers must
            // handle a missing item.
            IList<PayEvnt0002EmpEtpView> reportData =
                    _session.CreateSQLQuery(sql)
                        .AddEntity(typeof(PayEvnt0002EmpEtpView))
                        .SetParameter("pIdPayEvntEmpEtp", idPayEvntEmpEtp)
                        .List<PayEvnt0002EmpEtpView>();
            if (reportData.Any())
                return reportData.First();
            else
                return null;
        }

        /// <summary>
        /// based on PayEvntEmp.id to get full PayEvntEmpEtp. This is for PayEvent0002DetailView
        /// </summary>
        public List<PayEvnt0002EmpEtpView> GetWePayEvnt0002EmpEtpList(int idPayEvntEmp)
        {
            string sql =
                @"SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // Every ETP row for the given EmpPayEvntEmpID is returned, unordered. No match yields
            // an empty list, not null.
            return _session.CreateSQLQuery(sql)
                    .AddEntity(typeof(PayEvnt0002EmpEtpView))
                    .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                    .List<PayEvnt0002EmpEtpView>().ToList();
        }
    }
}
