/*
 * Reads the payroll company details for one company by running SQL text from ResourceHelper with
 * pPayrollCompanyID and mapping the rows onto Tfnd0003PayrollCompanyView. The method keeps only
 * the first returned row.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class Tfnd0003PayrollCompanyManager
    {
        private readonly ISession _session;

        public Tfnd0003PayrollCompanyManager(ISession session)
        {
            _session = session;
        }

        public Tfnd0003PayrollCompanyView GetTfnd003PayrollCompanyDetails(int idPayrollCompany) 
        {
            var sql = ResourceHelper.PvAPITfnd0003PayrollCompanyView;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(Tfnd0003PayrollCompanyView))
                .SetParameter("pPayrollCompanyID", idPayrollCompany)
                .List<Tfnd0003PayrollCompanyView>();
            // Null when no company row matches. Any rows after the first are ignored.
            return results.Any() ? results.First() : null;
        }
    }
}
