/*
 * Reads deduction item rows from EmpPayEvntEmpDeductionItem through native SQL and maps them onto
 * PayEvnt0002EmpDeductionItemView. Both queries alias Id and EmpPayEvntEmpID to the view's
 * idPayEvntEmpDeductionItem and PayEvntEmpID, so a change to those aliases has to match the view's
 * mapping.
 */
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0002EmpDeductionItemManager
    {
        private readonly ISession _session;

         public WePayEvnt0002EmpDeductionItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpDeductionItemView GetWePayEvntEmpDeductionItemDetails(int idPayEvntEmpDeductionItem)
        {
            string sql = @"SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE Id = :pIdPayEvntEmpDeductionItem";

            // The named parameter keeps the id out of the SQL text. The caller gets the first
            // matching row, or null if there is none.
            IList<PayEvnt0002EmpDeductionItemView> reportData =
                    _session.CreateSQLQuery(sql)
                        .AddEntity(typeof(PayEvnt0002EmpDeductionItemView))
                        .SetParameter("pIdPayEvntEmpDeductionItem", idPayEvntEmpDeductionItem)
                        .List<PayEvnt0002EmpDeductionItemView>();
            if (reportData.Any())
                return reportData.First();
            else
                return null;
        }

        /// <summary>
        /// based on PayEvntEmp.id to get full PayEvntEmpDeductionItem. This is for PayEvent0002DetailView
        /// </summary>
        public List<PayEvnt0002EmpDeductionItemView> GetWePayEvnt0002EmpDeductionItemList(int idPayEvntEmp)
        {
            string sql = @"SELECT Id as idPayEvntEmpDeductionItem, EmpPayEvntEmpID as PayEvntEmpID, DeductionType, PayeeDeductionAmount from EmpPayEvntEmpDeductionItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // Lists all deductions of one pay-event employee. An employee with none gives an empty
            // list, and the SQL imposes no order.
            return _session.CreateSQLQuery(sql)
                    .AddEntity(typeof(PayEvnt0002EmpDeductionItemView))
                    .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                    .List<PayEvnt0002EmpDeductionItemView>().ToList();
        }
    }
}
