/*
 * Reads allowance item rows of a pay-event employee from the EmpPayEvntEmpAllowanceItem table with
 * native SQL and maps them onto PayEvnt0002EmpAllowanceItemView. The column aliases turn Id and
 * EmpPayEvntEmpID into the view's idPayEvntEmpAllowanceItem and PayEvntEmpID names, so the aliases
 * must stay in step with that mapping.
 */
using NHibernate;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Managers
{
    public class WePayEvnt0002EmpAllowanceItemManager
    {
        private readonly ISession _session;

        public WePayEvnt0002EmpAllowanceItemManager(ISession session)
        {
            _session = session;
        }

        public PayEvnt0002EmpAllowanceItemView GetWePayEvntEmpAllowanceItemDetails(int idPayEvntEmpAllowanceItem)
        {
            string sql =
                @"SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE Id = :pIdPayEvntEmpAllowanceItem";


            // Filtering on Id yields at most one row when Id is the table key. The Any/First step
            // returns that row, or null when nothing matches.
            IList<PayEvnt0002EmpAllowanceItemView> reportData =
                    _session.CreateSQLQuery(sql)
                        .AddEntity(typeof(PayEvnt0002EmpAllowanceItemView))
                        .SetParameter("pIdPayEvntEmpAllowanceItem", idPayEvntEmpAllowanceItem)
                        .List<PayEvnt0002EmpAllowanceItemView>();
            if (reportData.Any())
                return reportData.First();
            else
                return null;
        }

        /// <summary>
        /// based on PayEvntEmp.id to get full PayEvntEmpAllowanceItem. This is for PayEvent0002DetailView
        /// </summary>
        public List<PayEvnt0002EmpAllowanceItemView> GetWePayEvnt0002EmpAllowanceItemList(int idPayEvntEmp)
        {
            string sql = @"SELECT Id as idPayEvntEmpAllowanceItem, EmpPayEvntEmpID as PayEvntEmpID, AllowanceType, OtherAllowanceType, PayeeAllowanceAmount from EmpPayEvntEmpAllowanceItem WHERE EmpPayEvntEmpID = :pIdPayEvntEmp";

            // Returns every item whose EmpPayEvntEmpID matches, in no guaranteed order, and an
            // empty list rather than null when there are none.
            return _session.CreateSQLQuery(sql)
                    .AddEntity(typeof(PayEvnt0002EmpAllowanceItemView))
                    .SetParameter("pIdPayEvntEmp", idPayEvntEmp)
                    .List<PayEvnt0002EmpAllowanceItemView>().ToList();
        }
    }
}
