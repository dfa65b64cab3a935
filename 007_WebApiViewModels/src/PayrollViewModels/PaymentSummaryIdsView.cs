/*
 * Identifies one stored payment summary PDF by key, employee code and financial year.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class PaymentSummaryIdsView
    {
        public virtual Int32 idPaymentSummaryPDF { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual Int32 FinancialYear { get; set; }
    }
}
