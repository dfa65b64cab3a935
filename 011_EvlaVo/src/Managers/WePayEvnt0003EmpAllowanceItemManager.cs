/*
 * Reads allowance items of an employee pay event from EmpPayEvntEmpAllowanceItem with raw SQL on
 * the injected session and returns the rows as PayEvnt0003EmpAllowanceItemView entities. One
 * method fetches a single item by its own Id. The other fetches all items that belong to one
 * EmpPayEvntEmpID. Both use the same column list and aliases.
 */
using NHibernate;
using NHibernate.SqlCommand;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0003EmpAllowanceItemManager
    {
        private readonly ISession _session;
        public WePayEvnt0003EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0003EmpAllowanceItemView GetWePayEvntEmpAllowanceItemDetails(int idPayEvntEmpAllowanceItem)
        {

            // Id and EmpPayEvntEmpID are aliased to idPayEvntEmpAllowanceItem and PayEvntEmpID so
            // the columns line up with the entity's mapped names. These aliases must stay in step
            // with the entity mapping and with the list query below.
            string sql = $@"SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE Id = :pIdPayEvntEmpAllowanceItem";

            IList<PayEvnt0003EmpAllowanceItemView> q = _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpAllowanceItemView))
                .SetParameter("pIdPayEvntEmpAllowanceItem", idPayEvntEmpAllowanceItem)
                .List<PayEvnt0003EmpAllowanceItemView>();

            // An unknown Id yields null rather than an exception; otherwise the first row is
            // returned.
            if (!q.Any())
            {
                return null;
            }
            
            return q.First();
        }

        public List<PayEvnt0003EmpAllowanceItemView> GetWePayEvnt0003EmpAllowanceItemList(int idPayEvntEmp)
        {
            string sql = $@"SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            return _session.CreateSQLQuery(sql)
                .AddEntity(typeof(PayEvnt0003EmpAllowanceItemView))
                .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                .List<PayEvnt0003EmpAllowanceItemView>().ToList();
        }
    }
}
