/*
 * Holds one payment summary document as raw PDF bytes, along with its employee code, period end,
 * creation time, type and name.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class PaymentSummaryPDFView
    {
        public virtual Int32 idPaymentSummaryPDF { get; set; }

        public virtual string EmpCode { get; set; }

        public virtual DateTime PeriodEnd { get; set; }

        public virtual DateTime DateCreated { get; set; }

        public virtual string PDFType { get; set; }

        public virtual string PDFName { get; set; }

        public virtual byte[] PDFContents { get; set; }
    }
}
