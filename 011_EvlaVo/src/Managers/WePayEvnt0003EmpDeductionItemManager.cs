/*
 * Fetches deduction items for employee pay events from EmpPayEvntEmpDeductionItem as
 * PayEvnt0003EmpDeductionItemView entities, using raw parameterised SQL on the injected session. A
 * lookup by item Id returns one view or null. A lookup by EmpPayEvntEmpID returns every matching
 * item. Both queries select DeductionType and PayeeDeductionAmount under the same aliases.
 */
using NHibernate;
using NHibernate.SqlCommand;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.FenteVikParyollViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0003EmpDeductionItemManager
    {
        private readonly ISession _session;
        public WePayEvnt0003EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0003EmpDeductionItemView GetWePayEvntEmpDeductionItemDetails(int idPayEvntEmpDeductionItem)
        {

            // The aliases idPayEvntEmpDeductionItem and PayEvntEmpID rename the key columns to the
            // names the entity expects, and the list query below repeats them exactly.
            string sql = $@"SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE Id = :pIdPayEvntEmpDeductionItem";

            IList<PayEvnt0003EmpDeductionItemView> q = _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpDeductionItemView))
                .SetParameter("pIdPayEvntEmpDeductionItem", idPayEvntEmpDeductionItem)
                .List<PayEvnt0003EmpDeductionItemView>();

            if (!q.Any())
            {
                return null;
            }

            return q.First();
        }

        public List<PayEvnt0003EmpDeductionItemView> GetWePayEvnt0003EmpDeductionItemList(int idPayEvntEmp)
        {

            string sql = $@"SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // When no rows match, this returns an empty list, never null.
            return _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpDeductionItemView))
                .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                .List<PayEvnt0003EmpDeductionItemView>().ToList();
        }
    }
}
