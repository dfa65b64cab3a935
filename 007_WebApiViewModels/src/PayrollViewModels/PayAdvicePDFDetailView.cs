/*
 * Extends PayAdvicePDFIdsView with an Instance number and adds nothing else.
 */
namespace WebApiViewModels.PayrollViewModels
{
    public class PayAdvicePDFDetailView : PayAdvicePDFIdsView
    {
        public virtual int Instance { get; set; }
    }
}
