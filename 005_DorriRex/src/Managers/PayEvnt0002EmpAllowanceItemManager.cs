/*
 * Reads the allowance item rows of one pay event employee by running SQL text held in
 * ResourceHelper through the injected NHibernate session and mapping the rows onto
 * PayEvnt0002EmpAllowanceItemView. Both methods run the same query with the same piPayEvntEmpID
 * value. One keeps only the first row and the other returns every row.
 */
using DorriRex.Utils;
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace DorriRex.Managers
{
    public class PayEvnt0002EmpAllowanceItemManager
    {
        private readonly ISession _session;

        public PayEvnt0002EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpAllowanceItemView GetPayEvnt0002EmpAllowanceItemDetails(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpAllowanceItem;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpAllowanceItemView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpAllowanceItemView>();
            // Any() guards First(), so an employee with no rows gives null instead of an
            // exception. Any rows after the first are dropped.
            return results.Any() ? results.First() : null;
        }

        public List<PayEvnt0002EmpAllowanceItemView> GetPayEvnt0002EmpAllowanceItemList(int idPayEvntEmp)
        {
            var sql = ResourceHelper.PvAPIPayEvnt0002EmpAllowanceItem;
            var results = _session.CreateSQLQuery(sql).AddEntity(typeof(PayEvnt0002EmpAllowanceItemView))
                .SetParameter("piPayEvntEmpID", idPayEvntEmp)
                .List<PayEvnt0002EmpAllowanceItemView>();
            // Copies the NHibernate result into a List, which is empty when no rows match.
            return results.ToList();
        }
    }
}
