/*
 * Defines the JSON contracts for the gateway's register, token, SSID, lodge and lodge-query calls,
 * with Newtonsoft attributes setting the wire names. It also defines two result wrappers.
 * BatchLodgeQueryResult holds the logic: it is built from a deserialised BatchLodgeQueryResponse
 * and splits the ATO response summaries into employer-level and employee-level lists by Location.
 * It then derives an AagPayloadStatus and a message from the request state, the ATO status, or a
 * severity code found in the first raw response. BatchLodgeResult exposes a receipt id only when
 * the lodge response reports success.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using WebApiViewModels.Utils;

namespace SbrConnectUtilsLib
{
    public class AagRegisterRequest
    {
        [JsonProperty("customer_id")]
        public string CustomerId { get; set; }
        [JsonProperty("product_type")]
        public string ProductType { get; set; }
        [JsonProperty("tags")]
        public Dictionary<string, string> Tags { get; set; }
    }

    /// <summary>
    /// CreatedAt is a non-nullable DateTime, so if the field is absent from the JSON it stays
    /// DateTime.MinValue.
    /// </summary>
    public class AagRegisterResponse
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("secret")]
        public string Secret { get; set; }
        [JsonProperty("allowed_grants")]
        public List<string> AllowedGrants { get; set; }
        [JsonProperty("scopes")]
        public List<AagRegisterScope> Scopes { get; set; }
        [JsonProperty("customer_id")]
        public string CustomerId { get; set; }
        [JsonProperty("product_type")]
        public string ProductType { get; set; }
        [JsonProperty("is_active")]
        public bool IsActive { get; set; }
        [JsonProperty("created_at")]
        public DateTime CreatedAt { get; set; }
        [JsonProperty("tags")]
        public Dictionary<string, string> Tags { get; set; }
    }

    public class AagRegisterScope
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("name")]
        public string Name { get; set; }
    }

    public class AagTokenResponse
    {
        [JsonProperty("token_type")]
        public string TokenType { get; set; }
        /// <summary>
        /// An int; if the field is missing it deserialises as 0.
        /// </summary>
        [JsonProperty("expires_in")]
        public int ExpiresIn { get; set; }
        [JsonProperty("access_token")]
        public string AccessToken { get; set; }
        [JsonProperty("scope")]
        public string Scope { get; set; }
    }

    public class AagSsidRequest
    {
        [JsonProperty("Abn")]
        public string Abn { get; set; }
        [JsonProperty("ProductId")]
        public string ProductId { get; set; }
    }

    public class AagSsidResponse
    {
        [JsonProperty("Result")]
        public string Result { get; set; }
        [JsonProperty("Data")]
        public AagSsidResponseData Data { get; set; }
        [JsonProperty("Error")]
        public string Error { get; set; }
    }

    public class AagSsidResponseData
    {
        [JsonProperty("Ssid")]
        public string Ssid { get; set; }
    }

    /// <summary>
    /// One document in a lodge batch. CreateLodgePayload sets Type to "Main" for the pay event and
    /// "Schedule" for each employee document.
    /// </summary>
    public class AagPayloadAtoPayload
    {
        [JsonProperty("Type")]
        public string Type { get; set; }
        [JsonProperty("PayloadName")]
        public string PayloadName { get; set; }
        [JsonProperty("DocumentId")]
        public string DocumentId { get; set; }
        [JsonProperty("ClientGeneratedPayload")]
        public string ClientGeneratedPayload { get; set; }
    }

    public class AagPayloadBatch
    {
        [JsonProperty("PayloadList")]
        public List<AagPayloadAtoPayload> PayloadList { get; set; }
    }

    public class AagPayloadMessageInfo
    {
        [JsonProperty("Form")]
        public string Form { get; set; }
        [JsonProperty("Year")]
        public int Year { get; set; }
        [JsonProperty("Action")]
        public string Action { get; set; }
    }

    public class AagPayloadVendorInfo
    {
        [JsonProperty("BmsName")]
        public string BmsName { get; set; }
        [JsonProperty("BmsVendor")]
        public string BmsVendor { get; set; }
        [JsonProperty("BmsVersion")]
        public string BmsVersion { get; set; }
        [JsonProperty("ProductId")]
        public string ProductId { get; set; }
        [JsonProperty("SoftwareSubscriptionId")]
        public string SoftwareSubscriptionId { get; set; }
        [JsonProperty("OwnerRole")]
        public string OwnerRole { get; set; }
        [JsonProperty("BusinessId")]
        public string BusinessId { get; set; }
    }

    /// <summary>
    /// The root object that CreateLodgePayload serialises as the lodge request body.
    /// </summary>
    public class AagPayload
    {
        [JsonProperty("MessageInfo")]
        public AagPayloadMessageInfo MessageInfo { get; set; }
        [JsonProperty("VendorInfo")]
        public AagPayloadVendorInfo VendorInfo { get; set; }
        [JsonProperty("Batch")]
        public List<AagPayloadBatch> Batch { get; set; }
    }

    /// <summary>
    /// Result is compared case-sensitively with "Success" and "Error". Any other Result with no
    /// Error object leaves both IsSuccess and HasError false.
    /// </summary>
    public class LodgementRequestResponse
    {
        [JsonProperty("Result")]
        public string Result { get; set; }

        [JsonProperty("Data")]
        public LodgementRequestData Data { get; set; }

        [JsonProperty("Error")]
        public LodgementErrorData Error { get; set; }

        // Helper properties
        [JsonIgnore]
        public bool IsSuccess => Result == "Success";

        /// <summary>
        /// Can be true together with IsSuccess when Result is "Success" but an Error object is also
        /// present.
        /// </summary>
        [JsonIgnore]
        public bool HasError => Error != null || Result == "Error";

        /// <summary>
        /// Null when the response had no Data section.
        /// </summary>
        [JsonIgnore]
        public string RequestId => Data?.RequestId;

        [JsonIgnore]
        public string ErrorMessage => Error?.Message;
    }

    public class LodgementRequestData
    {
        [JsonProperty("RequestId")]
        public string RequestId { get; set; }
    }

    public class LodgementErrorData
    {
        [JsonProperty("Type")]
        public string Type { get; set; }

        [JsonProperty("Message")]
        public string Message { get; set; }
    }

    /// <summary>
    /// A plain carrier for a lodge call's outcome. Only ReceiptId is computed.
    /// </summary>
    public class BatchLodgeResult
    {
        public string ResponsePayload { get; set; }
        public string ErrorMessage { get; set; }
        public bool SuccessfulInteraction { get; set; }
        public AagEnums.AagPayloadStatus Status { get; set; }
        public LodgementRequestResponse BatchLodgeResponse { get; set; }
        /// <summary>
        /// BatchLodgeResponse must be set before this is read, because it is dereferenced without a
        /// null check. Returns the RequestId only when Result is exactly "Success", otherwise null.
        /// </summary>
        public string ReceiptId { get { return BatchLodgeResponse.IsSuccess ? BatchLodgeResponse.RequestId : null; } }
    }

    /// <summary>
    /// Built once from a lodge-query response. All of its status and message logic runs in the
    /// constructor.
    /// </summary>
    public class BatchLodgeQueryResult
    {
        public string ResponsePayload { get; set; }
        public string ErrorMessage { get; set; }
        public bool SuccessfulInteraction { get; set; }
        public AagEnums.AagPayloadStatus Status { get; set; }

        public BatchLodgeQueryResponse BatchLodgeQueryResponsePayload;
        /// <summary>
        /// Summaries whose Location is null or has no dot, meaning the error applies to the whole
        /// submission.
        /// </summary>
        public List<BatchLodgeQueryResponseSummary> EmployerErrorList;
        /// <summary>
        /// Summaries whose Location contains a dot, e.g. "100.7". GetEmployeeFromLocation can read
        /// the employee id from these.
        /// </summary>
        public List<BatchLodgeQueryResponseSummary> EmployeeErrorList;

        /// <summary>
        /// The argument must not be null, because its Data is read immediately.
        /// </summary>
        public BatchLodgeQueryResult(BatchLodgeQueryResponse batchLodgeQueryResponse)
        {
            this.BatchLodgeQueryResponsePayload = batchLodgeQueryResponse;
            EmployerErrorList = new List<BatchLodgeQueryResponseSummary>();
            EmployeeErrorList = new List<BatchLodgeQueryResponseSummary>();

            // With no Data there is nothing to classify. Both error lists stay empty and the
            // message comes from Error.Message, or the fixed text when that is null.
            if (BatchLodgeQueryResponsePayload.Data == null)
            {
                Status = AagEnums.AagPayloadStatus.Aag_Failed_UnknownError;
                ErrorMessage = BatchLodgeQueryResponsePayload.ErrorMessage ?? "Unknown error occurred";
                return;
            }

            // With no ATO response yet, the gateway's RequestState alone decides the status,
            // compared case-insensitively via ToUpper. ErrorMessage is left null on this path. A
            // null or unlisted state leaves Status at its default value 0,
            // Gen_AuthenticationError, which AagEnums maps to SubmissionError.
            if (BatchLodgeQueryResponsePayload.Data.AtoResponse == null)
            {
                switch(BatchLodgeQueryResponsePayload.Data.RequestState?.ToUpper())
                {
                    case "PENDING_INITIALISED": Status = AagEnums.AagPayloadStatus.Aag_Pending_Initialised; break;
                    case "PENDING_RECEIPTIDRECEIVED": Status = AagEnums.AagPayloadStatus.Aag_Pending_ReceiptIdReceived; break;
                    case "FAILED_SECURITYTOKENINVALID": Status = AagEnums.AagPayloadStatus.Aag_Failed_SecurityTokenInvalid; break;
                    case "FAILED_SBRUNAVAILABLE": Status = AagEnums.AagPayloadStatus.Aag_Failed_SBRUnavailable; break;
                    case "FAILED_INVALIDDATA": Status = AagEnums.AagPayloadStatus.Aag_Failed_InvalidData; break;
                    case "FAILED_ENGINEEXCEPTION": Status = AagEnums.AagPayloadStatus.Aag_Failed_EngineException; break;
                    case "FAILED_UNKNOWNERROR": Status = AagEnums.AagPayloadStatus.Aag_Failed_UnknownError; break;
                    case "FAILED_ATORESPONSEPROCESSINGERROR": Status = AagEnums.AagPayloadStatus.Aag_Failed_AtoResponseProcessingError; break;
                    case "FAILED_POSTREQUESTEXPIRED": Status = AagEnums.AagPayloadStatus.Aag_Failed_PostRequestExpired; break;
                    case "FAILED_REQUESTNOTFOUND": Status = AagEnums.AagPayloadStatus.Aag_Failed_RequestNotFound; break;
                    case "FAILED_RECEIPTIDNOTRECEIVED": Status = AagEnums.AagPayloadStatus.Aag_Failed_ReceiptIdNotReceived; break;
                    case "SUCCESS": Status = AagEnums.AagPayloadStatus.Aag_Success; break;
                }
                return;
            }

            // If ResponseSummary was absent from the JSON, it keeps the empty list created by the
            // BatchLodgeQueryAtoResponse constructor, and this loop does nothing.
            foreach (BatchLodgeQueryResponseSummary item in BatchLodgeQueryResponsePayload.Data.AtoResponse.ResponseSummary)
            {
                // Example: "100" or null goes to EmployerErrorList, and "100.7" goes to
                // EmployeeErrorList. Only the presence of a dot is tested, not whether the suffix
                // is a number.
                if(item.Location==null || !item.Location.Contains("."))
                {
                    EmployerErrorList.Add(item);
                }
                else
                {
                    EmployeeErrorList.Add(item);
                }
            }

            // AtoResponse.Status must be non-null, because it is uppercased directly. Matching is
            // therefore case-insensitive, so "Failed" and "FAILED" behave the same.
            switch (BatchLodgeQueryResponsePayload.Data.AtoResponse.Status.ToUpper())
            {
                case "PENDING":
                    Status = AagEnums.AagPayloadStatus.Ato_Pending;
                    ErrorMessage = "Submission Initiated";
                    break;
                case "SUCCESS":
                    Status = AagEnums.AagPayloadStatus.Ato_Success;
                    ErrorMessage = "Ato Success";
                    break;
                case "FAILED":
                    if(BatchLodgeQueryResponsePayload.Data.AtoResponse.RawResponse!=null && BatchLodgeQueryResponsePayload.Data.AtoResponse.RawResponse.Count > 0)
                    {
                        // Only the first raw response is searched for the severity tag. If it has
                        // no such tag, the status falls back to Ato_Unknown below, even when later
                        // entries contain one.
                        int startIndex = BatchLodgeQueryResponsePayload.Data.AtoResponse.RawResponse[0].IndexOf("<tns:MaximumSeverity.Code>");
                        int endIndex = BatchLodgeQueryResponsePayload.Data.AtoResponse.RawResponse[0].IndexOf("</tns:MaximumSeverity.Code>");

                        if(startIndex!=-1 && endIndex!=-1)
                        {
                            // The code starts just after the 26-character opening tag. Example:
                            // with startIndex 40 and endIndex 71, the substring starts at 66 and
                            // is 5 characters long, such as "Error". The comparisons below are
                            // case-sensitive, so only "Partial" and "Error" map to the specific
                            // failure statuses.
                            string errorCode = BatchLodgeQueryResponsePayload.Data.AtoResponse.RawResponse[0].Substring(startIndex+ "<tns:MaximumSeverity.Code>".Length, endIndex-(startIndex+ "<tns:MaximumSeverity.Code>".Length));
                            if(errorCode=="Partial")
                            {
                                Status = AagEnums.AagPayloadStatus.Ato_Failed_Partial;
                                ErrorMessage = "Some Employees weren't accepted";
                            }
                            else if (errorCode=="Error")
                            {
                                Status = AagEnums.AagPayloadStatus.Ato_Failed_Full;
                                ErrorMessage = "Payload rejected";
                            }
                            else
                            {
                                // Any other severity code, for example "Warning", becomes
                                // Ato_Unknown. It uses the first employer-level summary message if
                                // there is one.
                                Status = AagEnums.AagPayloadStatus.Ato_Unknown;
                                ErrorMessage = EmployerErrorList.Count > 0 ? EmployerErrorList[0].Message : "Unknown error occurred";
                            }
                        }
                        else
                        {
                            Status = AagEnums.AagPayloadStatus.Ato_Unknown;
                            ErrorMessage = EmployerErrorList.Count > 0 ? EmployerErrorList[0].Message : "Unknown error occurred";
                        }
                    }
                    else
                    {
                        Status = AagEnums.AagPayloadStatus.Ato_Unknown;
                        ErrorMessage = EmployerErrorList.Count > 0 ? EmployerErrorList[0].Message : "Unknown error occurred";
                    }
                    break;
                // An unrecognised ATO status is treated as still in progress at the gateway, which
                // AagEnums maps to Submitted, so the caller can query again.
                default:
                    Status = AagEnums.AagPayloadStatus.Aag_Pending_ReceiptIdReceived;
                    ErrorMessage = "Unknown error - please refresh";
                    break;
            }
        }
    }

    // Root response object
    public class BatchLodgeQueryResponse
    {
        /// <summary>
        /// Compared exactly with "Success" and "Error" by the helper properties below.
        /// </summary>
        [JsonProperty("Result")]
        public string Result { get; set; }

        [JsonProperty("Data")]
        public BatchLodgeQueryData Data { get; set; }

        [JsonProperty("Error")]
        public BatchLodgeQueryError Error { get; set; }

        // Helper properties
        [JsonIgnore]
        public bool IsSuccess => Result == "Success";

        [JsonIgnore]
        public bool HasError => Error != null || Result == "Error";

        /// <summary>
        /// Reads only the top-level Error object, not Data.ErrorMessage. The BatchLodgeQueryResult
        /// constructor relies on this when Data is missing.
        /// </summary>
        [JsonIgnore]
        public string ErrorMessage => Error?.Message;

        [JsonIgnore]
        public string RequestState => Data?.RequestState;

        [JsonIgnore]
        public string ReceiptId => Data?.ReceiptId;
    }

    // Data section
    public class BatchLodgeQueryData
    {
        [JsonProperty("RequestState")]
        public string RequestState { get; set; }

        [JsonProperty("ReceiptId")]
        public string ReceiptId { get; set; }

        [JsonProperty("InteractionIsComplete")]
        public bool InteractionIsComplete { get; set; }

        [JsonProperty("ErrorMessage")]
        public string ErrorMessage { get; set; }

        [JsonProperty("AtoResponse")]
        public BatchLodgeQueryAtoResponse AtoResponse { get; set; }
    }

    // ATO Response section
    public class BatchLodgeQueryAtoResponse
    {
        [JsonProperty("Status")]
        public string Status { get; set; }

        [JsonProperty("ResponseSummary")]
        public List<BatchLodgeQueryResponseSummary> ResponseSummary { get; set; }

        [JsonProperty("GeneratedMessageId")]
        public string GeneratedMessageId { get; set; }

        [JsonProperty("RawResponse")]
        public List<string> RawResponse { get; set; }

        // Constructor to initialize empty lists
        public BatchLodgeQueryAtoResponse()
        {
            // Newtonsoft calls this constructor before filling properties, so a list absent from
            // the JSON stays empty instead of null.
            ResponseSummary = new List<BatchLodgeQueryResponseSummary>();
            RawResponse = new List<string>();
        }
    }

    // Response Summary item
    public class BatchLodgeQueryResponseSummary
    {
        [JsonProperty("ErrorCode")]
        public string ErrorCode { get; set; }

        [JsonProperty("Severity")]
        public string Severity { get; set; }

        [JsonProperty("Message")]
        public string Message { get; set; }

        /// <summary>
        /// GetEmployeeFromLocation reads the part after the dot as an id. CreateLodgePayload builds
        /// employee DocumentIds in the same "event.employee" form.
        /// </summary>
        [JsonProperty("Location")]
        public string Location { get; set; }

        [JsonProperty("Path")]
        public string Path { get; set; }
    }

    // Error object
    public class BatchLodgeQueryError
    {
        [JsonProperty("Type")]
        public string Type { get; set; }

        [JsonProperty("Message")]
        public string Message { get; set; }
    }
}
