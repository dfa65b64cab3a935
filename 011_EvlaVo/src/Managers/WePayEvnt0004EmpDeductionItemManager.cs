/*
 * Reads Stp2PayEvntEmpDeductionItem rows, either one item by its own Id or all items of one
 * employee row by Stp2PayEvntEmpID. Each row is mapped onto PayEvnt0004EmpDeductionItemView.
 */
using NHibernate;
using NHibernate.Transform;
using System.Collections.Generic;
using System.Linq;
using NHibernate.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0004EmpDeductionItemManager
    {
        private readonly ISession _session;

        public WePayEvnt0004EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        /// <summary>
        /// Looks up by the item's primary key, so at most one row is expected. Returns null when
        /// the Id is not found.
        /// </summary>
        public PayEvnt0004EmpDeductionItemView GetWePayEvnt0004EmpDeductionItemDetails(int idPayEvntEmpDeductionItem)
        {
            // Id is aliased to idPayEvnt0004EmpDeductionItem so AddEntity finds it under the
            // view's name.
            string queryText =
                @"SELECT Id as idPayEvnt0004EmpDeductionItem, Stp2PayEvntEmpID, DeductionType, PayeeDeductionAmount from Stp2PayEvntEmpDeductionItem WHERE Id = :pIdPayEvntEmpDeductionItem";

            var query = _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpDeductionItemView))
                .SetParameter("pIdPayEvntEmpDeductionItem", idPayEvntEmpDeductionItem);

            IList<PayEvnt0004EmpDeductionItemView> deductions = query.List<PayEvnt0004EmpDeductionItemView>();

            return !deductions.Any() ? null : deductions.First();
        }

        /// <summary>
        /// The argument is compared with Stp2PayEvntEmpID. Without ORDER BY the order is not fixed,
        /// and an employee row with no deductions gets an empty list.
        /// </summary>
        public List<PayEvnt0004EmpDeductionItemView> GetWePayEvnt0004EmpDeductionItemList(int idPayEvntEmp)
        {
            string queryText =
                 @"SELECT Id as idPayEvnt0004EmpDeductionItem, Stp2PayEvntEmpID, DeductionType, PayeeDeductionAmount from Stp2PayEvntEmpDeductionItem WHERE Stp2PayEvntEmpID = :pIdStp2PayEvntEmp";

            return _session.CreateSQLQuery(queryText).AddEntity(typeof(PayEvnt0004EmpDeductionItemView))
                .SetParameter("pIdStp2PayEvntEmp", idPayEvntEmp).List<PayEvnt0004EmpDeductionItemView>().ToList();
        }
    }
}
