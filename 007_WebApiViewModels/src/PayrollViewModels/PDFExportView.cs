/*
 * Carries one pay advice PDF for export: employee code and id, advice number, period dates and id,
 * pay advice and pay dates, gross pay, file type and name, an external person id, creation date
 * and the PDF bytes.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class PDFExportView
    {
        public virtual int idSagePeoplePDFExport { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual int EmpId { get; set; }
        public virtual int AdviceNumber { get; set; }
        public virtual DateTime PeriodStart { get; set; }
        public virtual DateTime PeriodEnd { get; set; }
        public virtual DateTime PayAdviceDate { get; set; }
        public virtual int PeriodID { get; set; }
        public virtual double GrossPay { get; set; }
        public virtual string FileType { get; set; }
        public virtual string FileName { get; set; }
        public virtual DateTime PayDate { get; set; }
        public virtual string SagePeopleId { get; set; }
        public virtual DateTime DateCreated { get; set; }
        public virtual byte[] PDFContents { get; set; }
    }
}
