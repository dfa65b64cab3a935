/*
 * Reads the Etp rows of one pay event employee through SQL text from ResourceHelper and maps them
 * onto PayEvnt0002EmpEtpView using the injected session. The details and list methods run the
 * identical query. They differ only in whether the first row or all rows are returned.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0002EmpEtpManager
    {
        private readonly ISession _session;

        public PayEvnt0002EmpEtpManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpEtpView GetPayEvnt0002EmpEtpDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpEtp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpEtpView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpEtpView>();
            // Gives null when nothing matches, and otherwise the first row even if more exist.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0002EmpEtpView> GetPayEvnt0002EmpEtpList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpEtp;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpEtpView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpEtpView>();
            // Empty list when the employee has no Etp rows.
            return results.ToList();
        }
    }
}
