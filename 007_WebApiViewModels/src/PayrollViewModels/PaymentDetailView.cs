/*
 * Extends PayAdviceSummaryView with a period id and a print id.
 */
namespace WebApiViewModels.PayrollViewModels
{
    public class PaymentDetailView : PayAdviceSummaryView
    {
        public virtual int PeriodId { get; set; }
        public virtual int PrintId { get; set; }
    }
}
