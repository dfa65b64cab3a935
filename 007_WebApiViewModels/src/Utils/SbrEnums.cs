/*
 * Holds the enums for gateway session slots, connection results, pay event and service types, and
 * submission header statuses. Only SbrHeaderStatus has explicit numbers, and its alias members
 * make several names share one number.
 */
using System.ComponentModel;

namespace WebApiViewModels.Utils
{
    public class SbrEnums
    {

        public enum SessionSlot
        {
            None,
            FirstHalf,
            SecondHalf
        }


        public enum SbrConnectionStatus
        {
            InProgress,
            Error,
            Success,
            ConnectionError
        }
     

        /// <summary>
        /// Unknown is 0, so a field left unset reads as Unknown.
        /// </summary>
        public enum SbrPayEventTypes
        {
            Unknown,
            PAYEVNT0003,
            PAYEVNT0003U,
            PAYEVNT0004,
            PAYEVNT0004U,
            PAYEVNT0001
        }



        /// <summary>
        /// Each Description is the service string that EmployeeEnums.GetEnumDescription returns for
        /// the member in place of its name.
        /// </summary>
        public enum SbrServiceTypes
        {
            [Description("tfnd.0003.2016.lodge.request")]
            TFND0003,

            [Description("payevnt.0002.2017.submit")]
            PAYEVNT0002,

            [Description("payevnt.0002.2017.update")]
            PAYEVNT0002U

        }

        /// <summary>
        /// Because aliases share numbers, ToString on a value such as 5 may yield any of its names,
        /// and a switch cannot hold case labels for two names of one number.
        /// </summary>
        public enum SbrHeaderStatus
        {
            Pending,
            InProgress,
            ValidationError,
            ConnectionError,
            Success,
            ReceiptPending,
            Cancelled,
            RetryPending,
            AtoErrorFull,
            AtoErrorPartial,
            Error,
            PayEvntExported,

            // Names the gateway workflows use. Each aliases the stored number it means: 0, 5 and 7
            // are the statuses still outstanding (polled again), 10 the data error.
            Created = Pending,
            Uploaded = Pending,
            Submitted = ReceiptPending,
            InProcess = ReceiptPending,
            Failed = RetryPending,
            PendingResponse = RetryPending,
            PoorData = Error,
            AtoSuccess = Success,
            AtoRejected = AtoErrorFull,
            AtoPartiallyAccepted = AtoErrorPartial,
            InvalidData = ValidationError,
            // SuperChoice results that still await the gateway's answer.
            SbrConnected = InProcess,
            Sending = InProcess,
            Sent = PendingResponse,
            SentWithWarnings = PendingResponse,
            // Final outcomes, not polled.
            SbrConnectError = 12,
            StpInformationError,
            ResponseReceived,
            UnknownError,
            SubmissionError
        }
    }
}
