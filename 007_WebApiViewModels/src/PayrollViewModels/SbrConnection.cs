/*
 * Records one connection attempt for the header identified by SbrHeaderId: its time, numeric
 * status and attempt count, the response text, the XBRL request and response, and any receipt.
 */
using System;

namespace WebApiViewModels.PayrollViewModels
{
    public class SbrConnection
    {
        public virtual int idSbrConnection { get; set; }

        //Relations
        public virtual int SbrHeaderId { get; set; }

        public virtual DateTime ConnectionTime { get; set; }

        public virtual int ConnectionStatus { get; set; }

        public virtual int Attempt { get; set; }

        public virtual string Response { get; set; }

        public virtual string DetailedResponse { get; set; }

        public virtual string XbrlRequest { get; set; }

        public virtual string XbrlResponse { get; set; }

        public virtual string ReceiptId { get; set; }

        public virtual string ReceiptPayload { get; set; }
    }
}
