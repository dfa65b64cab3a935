/*
 * Carries one employee PDF attachment: its name, employee id and code, pay period bounds and id,
 * creation date, document type, advice number and raw file contents.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    public class PDFAttachmentView
    {
        [IgnoreDataMember]
        public virtual int idPDFAttachment { get; set; }
        public virtual string attachmentName { get; set; }
        public virtual int EmployeeID { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual DateTime PeriodStart { get; set; }
        public virtual DateTime PeriodEnd { get; set; }
        public virtual DateTime DateCreated { get; set; }
        public virtual int PeriodId { get; set; }
        public virtual string DocumentType { get; set; }
        public virtual int AdviceNumber { get; set; }
        /// <summary>
        /// Holds the whole file in memory as raw bytes.
        /// </summary>
        public virtual byte[] AttachmentContents { get; set; }
    }
}
