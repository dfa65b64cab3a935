/*
 * Holds one header record: creation and status dates, an int Status and AttemptCount, response and
 * detailed response text, service type and parameters, receipt id and payload, and a linked
 * document id.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class SbrHeader
    {
        public virtual int idSbrHeader { get; set; }

        public virtual DateTime DateCreated { get; set; }

        public virtual DateTime StatusDate { get; set; }

        public virtual int Status { get; set; }

        public virtual int AttemptCount { get; set; }

        public virtual string Response { get; set; }

        public virtual string DetailedResponse { get; set; }

        public virtual string ServiceType { get; set; }

        public virtual string ServiceParameters { get; set; }

        public virtual string ReceiptId { get; set; }

        public virtual string ReceiptPayload { get; set; }

        public virtual int SbrDocumentId { get; set; }
    }
}
