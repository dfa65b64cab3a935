/*
 * Groups one income stream view with its lists of allowances, Etp records, lump sums, paid leave
 * and salary sacrifices. Each of those child view types carries a Stp2PayEvntEmpIncomeStreamID
 * field.
 */
using System.Collections.Generic;
using System.Web;
using WebApiViewModels.SbrViewModels;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpIncomeStreamItem
    {
        public PayEvnt0004EmpIncomeStreamView PayEvnt0004EmpIncomeStreamView { get; set; }
        public List<PayEvnt0004EmpAllowanceItemView> PayEvnt0004EmpAllowanceItemViewList { get; set; }
        public List<PayEvnt0004EmpEtpView> PayEvnt0004EmpEtpViewList { get; set; }
        public List<PayEvnt0004EmpLumpSumPaymentView> PayEvnt0004EmpLumpSumPaymentViewList { get; set; }
        public List<PayEvnt0004EmpPaidLeaveView> PayEvnt0004EmpPaidLeaveViewList { get; set; }
        public List<PayEvnt0004EmpSalarySacrificeView> PayEvnt0004EmpSalarySacrificeViewList { get; set; }


        /// <summary>
        /// Creates no lists, so each list property stays null until assigned and must be set before
        /// items are added.
        /// </summary>
        public PayEvnt0004EmpIncomeStreamItem()
        {
            
        }

    }
}
