/*
 * Defines the status codes for payloads sent through the gateway and maps them to the SbrEnums
 * header status. The mapping folds most gateway and general failures into SubmissionError and
 * gateway pending and success states into Submitted. ATO success, partial and full rejection each
 * keep a distinct header status. Several enum names are aliases sharing one numeric value, so a
 * switch case written for one alias also matches the others.
 */
using WebApiViewModels.Utils;

namespace SbrConnectUtilsLib
{
    public static class AagEnums
    {
        /// <summary>
        /// Aliases resolve through their shared value: Success and Accepted hit the Ato_Success
        /// case, and Pending hits Ato_Pending. Values with no case fall to default and become
        /// SubmissionError. These are WorkflowException and everything from RequestLimited onward.
        /// </summary>
        public static SbrEnums.SbrHeaderStatus MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus(AagPayloadStatus status)
        {
            switch (status)
            {
                case AagPayloadStatus.Gen_AuthenticationError:
                case AagPayloadStatus.Gen_LodgementError:
                    return SbrEnums.SbrHeaderStatus.SubmissionError;
                case AagPayloadStatus.Ato_Success:
                    return SbrEnums.SbrHeaderStatus.AtoSuccess;
                case AagPayloadStatus.Ato_Failed_Partial:
                    return SbrEnums.SbrHeaderStatus.AtoPartiallyAccepted;
                case AagPayloadStatus.Ato_Failed_Full:
                    return SbrEnums.SbrHeaderStatus.AtoRejected;
                case AagPayloadStatus.Ato_Pending:
                case AagPayloadStatus.Ato_Unknown:
                    return SbrEnums.SbrHeaderStatus.Submitted;
                case AagPayloadStatus.Aag_Pending_Initialised:
                case AagPayloadStatus.Aag_Pending_ReceiptIdReceived:
                    return SbrEnums.SbrHeaderStatus.Submitted;
                case AagPayloadStatus.Aag_Failed_InvalidData:
                    return SbrEnums.SbrHeaderStatus.InvalidData;
                case AagPayloadStatus.Aag_Failed_SecurityTokenInvalid:
                case AagPayloadStatus.Aag_Failed_SBRUnavailable:
                case AagPayloadStatus.Aag_Failed_EngineException:
                case AagPayloadStatus.Aag_Failed_UnknownError:
                case AagPayloadStatus.Aag_Failed_AtoResponseProcessingError:
                case AagPayloadStatus.Aag_Failed_PostRequestExpired:
                case AagPayloadStatus.Aag_Failed_RequestNotFound:
                case AagPayloadStatus.Aag_Failed_ReceiptIdNotReceived:
                    return SbrEnums.SbrHeaderStatus.SubmissionError;
                // Aag_Success means the gateway finished without an ATO response attached, so it
                // is still reported as Submitted rather than AtoSuccess.
                case AagPayloadStatus.Aag_Success:
                case AagPayloadStatus.LodgementSubmitted:
                    return SbrEnums.SbrHeaderStatus.Submitted;
                default:
                    return SbrEnums.SbrHeaderStatus.SubmissionError;
            }
        }

        /// <summary>
        /// Implicit numbering runs from Gen_AuthenticationError = 0 to Aag_Success = 18, then
        /// LodgementSubmitted = 19 and WorkflowException = 20. Calling ToString on an aliased value
        /// may return any of the names that share it.
        /// </summary>
        public enum AagPayloadStatus
        {
            Gen_AuthenticationError, Gen_LodgementError, Ato_Success, Ato_Failed_Partial, Ato_Failed_Full, Ato_Pending, Ato_Unknown, Aag_Pending_Initialised, Aag_Pending_ReceiptIdReceived, Aag_Failed_SecurityTokenInvalid, Aag_Failed_SBRUnavailable, Aag_Failed_InvalidData, Aag_Failed_EngineException, Aag_Failed_UnknownError, Aag_Failed_AtoResponseProcessingError, Aag_Failed_PostRequestExpired, Aag_Failed_RequestNotFound, Aag_Failed_ReceiptIdNotReceived, Aag_Success,
            // Results of a lodge request.
            LodgementSubmitted, WorkflowException,
            // Names the pay-event controllers test, each on the value a status query produces.
            Success = Ato_Success, Accepted = Ato_Success,
            Error = Ato_Failed_Full,
            Warnings = Ato_Failed_Partial, ProcessedWithErrors = Ato_Failed_Partial, PartiallyProcessed = Ato_Failed_Partial, AcceptedWithErrors = Ato_Failed_Partial,
            Pending = Ato_Pending, ATOProcessing = Ato_Pending,
            InProgress = Aag_Pending_ReceiptIdReceived, AccessGatewayProcessing = Aag_Pending_ReceiptIdReceived,
            /// <summary>
            /// After an alias, implicit numbering continues from that alias's value plus one. The
            /// next group therefore sets RequestLimited = WorkflowException + 1 (21) explicitly.
            /// Without it, PeriodNotAllowed would follow Received (7) as 8 and collide with
            /// Aag_Pending_ReceiptIdReceived.
            /// </summary>
            Received = Aag_Pending_Initialised,
            // Tested by the controllers but never produced by a status query.
            RequestLimited = WorkflowException + 1, PeriodNotAllowed, PeriodNotApproved, PeriodApprovalRequired, EmploymentChanged, EmploymentDidntChange, PeriodNotPending, PeriodCancelled, PeriodDeleted,
            /// <summary>
            /// Continues the count after PeriodDeleted (29): Discarded is 30 and Processed is 35.
            /// </summary>
            Discarded, ATOAcknowledged, ReportReceived, ReplyReceived, EmployerProcessed, Processed
        }
    }
}
