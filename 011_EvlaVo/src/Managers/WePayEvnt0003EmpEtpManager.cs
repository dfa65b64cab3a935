/*
 * Loads ETP rows from EmpPayEvntEmpEtp into PayEvnt0003EmpEtpView entities through raw SQL on the
 * injected session. It fetches either one row by its own Id, returning null when that row is
 * absent, or all rows for one EmpPayEvntEmpID as a list. Each row carries EtpCode, the payment
 * date, the tax-free and taxable termination payment components and the total PAYGW amount.
 */
using NHibernate;
using NHibernate.SqlCommand;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0003EmpEtpManager
    {
        private readonly ISession _session;
        public WePayEvnt0003EmpEtpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0003EmpEtpView GetWePayEvntEmpEtpDetails(int idPayEvntEmpEtp)
        {

            // Id and EmpPayEvntEmpID are aliased to the entity's idPayEvntEmpEtp and PayEvntEmpID
            // names; the list query uses the identical column list.
            string sql = $@"SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE Id = :pIdPayEvntEmpEtp";

            IList<PayEvnt0003EmpEtpView> q = _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpEtpView))
                .SetParameter("pIdPayEvntEmpEtp", idPayEvntEmpEtp)
                .List<PayEvnt0003EmpEtpView>();

            if (!q.Any())
            {
                return null;
            }

            return q.First();
        }

        public List<PayEvnt0003EmpEtpView> GetWePayEvnt0003EmpEtpList(int idPayEvntEmp)
        {
            string sql = $@"SELECT Id as idPayEvntEmpEtp, EmpPayEvntEmpID as PayEvntEmpID, EtpCode, PayeeEtpPaymentDate, PayeeTerminationPaymentTaxFreeComponent,    PayeeTerminationPaymentTaxableComponent, PayeeTotalEtpPaygwAmount from EmpPayEvntEmpEtp WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // An employee with no ETP rows yields an empty list.
            return _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpEtpView))
                .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                .List<PayEvnt0003EmpEtpView>().ToList();
        }
    }
}
