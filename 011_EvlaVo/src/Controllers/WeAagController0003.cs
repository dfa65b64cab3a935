using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;



using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;

using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// This class assists with loading and saving objects to and from the database. 
    /// </summary>
    public class WeAagController0003
    {
        /// <summary>
        /// Each helper controller built from this context opens its own session factory and
        /// session, so every call below touches the database through a separate connection.
        /// </summary>
        private FenteVikDbContext _ctx;

        /// <summary>
        /// Constructor 
        /// </summary>
        /// <param name="dbContext"></param>
        public WeAagController0003(FenteVikDbContext dbContext)
        {
            _ctx = dbContext;
        }

        /// <summary>
        /// Underscores become spaces and the text is lowered before title casing, so "BAD_REQUEST"
        /// is stored as "Bad Request". A null value throws here.
        /// </summary>
        private string ToTitleCase(string value)
        {
            return System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(value.Replace('_', ' ').ToLower());
        }

        /// <summary>
        /// This method reads the data from the database and provides the data that is needed to 
        /// send to the Access Gateway as the payload
        /// </summary>
        /// <param name="sbrHeaderId">The ID of the row in the SbrHeader that corresponds to the lodge request</param>
        /// <param name="isUpdate">whether the transaction is a first time transaction or an update for a previous transaction</param>
        /// <param name="bmsName">The name of the software product</param>
        /// <param name="bmsVersion">The version of the software product</param>
        /// <param name="bmsVendor">The registered Software product vender name</param>
        /// <param name="productId"></param>
        /// <param name="softwareSubscriptionId"></param>
        /// <param name="abn">The registered ABN of the product vendor</param>
        /// <returns>The JSON string to be used as the payload to Access Gateway</returns>
        public string GetPayEvnt0003BySbrHeaderId(int sbrHeaderId, bool isUpdate, string bmsName, string bmsVersion,
                                                    string bmsVendor, string productId, string softwareSubscriptionId, string abn)
        {
            // Assigned only through the out parameter below, so the read must succeed before the
            // payload can be built.
            string payEvntXml;
            List<string> payEvntEmpXmls = new List<string>();
            List<int> payEvntEmpIDs = new List<int>();

            var sbrController = new WeSbrController(_ctx);
            // A missing header returns null and the read below then fails on SbrDocumentId, so a
            // header must exist for this id.
            var sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            // Shares the context of the sbr controller, which was built from _ctx, so both read
            // the same database.
            var payEvnt0003Controller = new WePayEvnt0003Controller(sbrController.fenteVikDbContext);
            try
            {
                // The employee XML list and the ID list are filled in the same loop, so index i of
                // one matches index i of the other, which the payload builder receives side by
                // side.
                payEvnt0003Controller.ReadPayEvntFromPayEventId(sbrHeader.SbrDocumentId, isUpdate, out payEvntXml, out payEvntEmpXmls, out payEvntEmpIDs);
            }
            finally
            {
                // Dispose rolls back any open transaction and closes the session and factory even
                // when serialisation throws.
                payEvnt0003Controller.Dispose();
                sbrController.Dispose();
            }
            // Form id passed for the 0003 pay event; the 0004 controller passes 2020 instead, so
            // the two must not be swapped.
            int formId = 2018;
            // Only the two words "Update" and "Submit" are sent, chosen by isUpdate.
            string updateType = isUpdate ? "Update" : "Submit";
            string payLoad = AagPayloadHelper.CreateLodgePayload(payEvntXml, payEvntEmpXmls, sbrHeader.SbrDocumentId, payEvntEmpIDs, formId, updateType,
                                                                    bmsName, bmsVendor, bmsVersion, productId, softwareSubscriptionId, "ABN", abn);
            return payLoad;
        }

        /// <summary>
        /// This updates the setting and adds a SBR connection for the given SbrHeader ID and sets the status.
        /// </summary>
        /// <param name="sbrHeaderId">rhe sbr SbrHeader ID</param>
        /// <param name="shortError">An error string to be shown to the user as the response</param>
        /// <param name="detailedError">A more detailed error to be shown to the user as the detailed response</param>
        /// <param name="payloadJson">The JSOn that was the payload attempting to be sent to the ATO by Access Gateway</param>
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payloadJson)
        {
            // The using block disposes the sbr controller, so nothing opened here outlives the
            // call.
            using (WeSbrController sbrController = new WeSbrController(_ctx))
            {
                var sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
                // An unknown header id is ignored silently, unlike the pay event methods below,
                // which throw.
                if (sbrHeader != null)
                {
                    sbrHeader.DetailedResponse = ToTitleCase(detailedError);
                    sbrHeader.Response = ToTitleCase(shortError);
                    // Fixed status code for an exception, set directly rather than mapped from a
                    // gateway status.
                    sbrHeader.Status = (int)WebApiViewModels.Utils.SbrEnums.SbrHeaderStatus.PoorData;

                    // The connection row copies the header values after title casing, so both
                    // records show the same text.
                    var sbrConnection = new SbrConnection
                    {
                        SbrHeaderId = sbrHeaderId,
                        Response = sbrHeader.Response,
                        ConnectionStatus = sbrHeader.Status,
                        DetailedResponse = sbrHeader.DetailedResponse,
                        ConnectionTime = DateTime.Now,
                        XbrlRequest = payloadJson,

                    };
                    // Header and connection are written together in one call.
                    sbrController.PostSbrConnection(sbrHeader, sbrConnection);
                }
            }
        }

        /// <summary>
        /// This updates the setting and adds a SBR connection for the given SbrHeader ID and sets the status
        /// </summary>
        /// <param name="sbrHeaderId">The SBR SbrHeader ID</param>
        /// <param name="status">The user displayed status of the event, mapped from the AAG enum by MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus</param>
        /// <param name="response">A error message describing the state of the transaction</param>
        /// <param name="detailedResponse">A more detailed explanation of the transaction response</param>
        /// <param name="payloadJson">The payload of data that was submitted to the ATO</param>
        /// <param name="responseJson">The data that was replies from the AAG as the response</param>
        /// <param name="receiptId">The ATO receipt number</param>
        public void SaveResponseToSbrHeader(int sbrHeaderId, AagEnums.AagPayloadStatus status, string response,
                                                        string detailedResponse, string payloadJson, string responseJson, string receiptId)
        {
            using (WeSbrController sbrController = new WeSbrController(_ctx))
            {
                var sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
                if (sbrHeader != null)
                {
                    // The gateway status is translated to the local header status before it is
                    // stored as an int.
                    WebApiViewModels.Utils.SbrEnums.SbrHeaderStatus sbrStatus = AagEnums.MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus(status);
                    sbrHeader.Status = (int)sbrStatus;
                    sbrHeader.DetailedResponse = detailedResponse;
                    sbrHeader.Response = response;
                    // A null receipt keeps any receipt already stored, so a later status check
                    // without a receipt does not erase it.
                    if (receiptId != null)
                    {
                        sbrHeader.ReceiptId = receiptId;
                    }

                    // Unlike the exception path, this row also keeps the gateway reply as well as
                    // the request.
                    var sbrConnection = new SbrConnection
                    {
                        XbrlResponse = responseJson,
                        SbrHeaderId = sbrHeaderId,
                        Response = sbrHeader.Response,
                        ConnectionStatus = sbrHeader.Status,
                        DetailedResponse = sbrHeader.DetailedResponse,
                        ConnectionTime = DateTime.Now,
                        XbrlRequest = payloadJson,
                    };
                    sbrController.PostSbrConnection(sbrHeader, sbrConnection);
                }
            }
        }

        /// <summary>
        /// This adds the MsgText to the the transmission status field of the pay event ID associated with the SBR header
        /// </summary>
        /// <param name="sbrHeaderId">The ID of the row from the SbrHeader DB table that corresponds to the lodge request</param>
        /// <param name="msg">The JSON of the PayEvntExport object</param>
        public void SavePayEvntExportMsgToPayEvent(int sbrHeaderId, string msg)
        {
            using var wePayEvnt0003Controller = new WePayEvnt0003Controller(_ctx);
            using var weSbrController = new WeSbrController(_ctx);
            var sbrHeader = weSbrController.GetSbrHeaderById(sbrHeaderId);
            // A missing header throws here instead of returning, because the pay event id comes
            // only from the header.
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }

            // The header's document id is the pay event id.
            int payEvntId = sbrHeader.SbrDocumentId;
            wePayEvnt0003Controller.SaveWePayEvnt0003Message(payEvntId, msg);
        }

        /// <summary>
        /// This uses the BatchLodgeQueryResult from the response of the AAG 
        /// to make any updates to the pay event ID associated with the SBR header
        /// </summary>
        /// <param name="sbrHeaderId">The ID of the row from the SbrHeader DB table that corresponds to the lodge request</param>
        /// <param name="batchLodgeQueryResult">The response message received from the Access Gateway</param>
        public void SaveResponseToPayEvent(int sbrHeaderId, BatchLodgeQueryResult batchLodgeQueryResult)
        {
            using var wePayEvnt0003Controller = new WePayEvnt0003Controller(_ctx);
            using var wePayEvnt0003EmpController = new WePayEvnt0003EmpController(_ctx);
            using var weSbrController = new WeSbrController(_ctx);
            // A missing header throws before any pay event or employee row is touched.
            var sbrHeader = weSbrController.GetSbrHeaderById(sbrHeaderId);
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }

            int payEvntId = sbrHeader.SbrDocumentId;


            // Accepted writes a fixed message and skips the employee error handling entirely.
            if (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Accepted)
            {
                // success, mark the pay event as accepted
                wePayEvnt0003Controller.SaveWePayEvnt0003Message(payEvntId, "Message accepted");
            }
            else if ((batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.ProcessedWithErrors) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Discarded) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.ATOProcessing) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.AccessGatewayProcessing) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.PartiallyProcessed) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.AcceptedWithErrors) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Received) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.ATOAcknowledged) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.ReportReceived) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.ReplyReceived) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.EmployerProcessed) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Processed) ||
                 (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Error))
            {
                // Employer messages are joined with CRLF; null messages add nothing, but still add
                // a separator when another message came before them.
                string errorDescription = "";
                // error status:, get all the batchLodgeQueryResult.EmployerErrorList messages, and append to an error field for the whole transaction. 
                foreach (var errorMessages in batchLodgeQueryResult.EmployerErrorList)
                {
                    errorDescription += (errorDescription.Length <= 0 ? "" : "\r\n") + (errorMessages.Message ?? "");
                }
                // Employer messages, when present, take priority over the generic Error text, so
                // an Error status with employer messages keeps those messages.
                if (errorDescription.Length > 0)
                {
                    wePayEvnt0003Controller.SaveWePayEvnt0003Message(payEvntId, errorDescription);
                }
                 // lodge request failed
                else if (batchLodgeQueryResult.Status == AagEnums.AagPayloadStatus.Error)
                {
                    // A 'fail' logic condition will contain the name of the field at logic error with an error message indicating 
                    // that the logic error was encountered and why. In this situation the ATO has returned a status of 
                    // 'notValidated' and the Location value for each BatchLodgeQueryResponse will contain the Employee Id value 
                    // linked with the data violating the ATO's logic rules.Please identify those employee and resubmit the 
                    // corrected lodgement document after first deleting the original declaration.
                    // see: https://stp.ato.gov.au/display/AGSS/Bad+Request+-+Submission+and+Query+Status
                    // so it is the corresponding employee that has failed validation, not the payevnt
                    if (batchLodgeQueryResult.EmployeeErrorList.Count > 0)
                    {
                        // Points the user at the employee rows, which are written by the loop
                        // below.
                        errorDescription = "Error - Please see individual employee status for reason(s)";
                    }
                    else
                    {
                        errorDescription = "Error reported from the ATO with no reason";
                    }
                    wePayEvnt0003Controller.SaveWePayEvnt0003Message(payEvntId, errorDescription);
                }
                // now we iterate through the EmployeeErrorList and appen the messages to the corresponding pay event emp
                // but first get all the unique employee IDs in the list
                var uniqueEmployeeIDs = new List<PayevntEmpErrorMessage>();
                // Employee errors are grouped by Location so each employee row is written once
                // with all its messages.
                foreach (var errorMessages in batchLodgeQueryResult.EmployeeErrorList)
                {
                    // Location is "<payEvntId>.<empId>"; one bad Location throws and leaves every
                    // employee row unwritten, though pay event messages above may already be saved.
                    int pos = BatchLodgeQueryResponseHelper.GetEmployeeFromLocation(errorMessages.Location);
                    bool posExists = false;
                    foreach (var msg in uniqueEmployeeIDs)
                    {
                        if (msg.PayevntEmpId == pos)
                        {
                            // Later messages for the same id are appended after CRLF in arrival
                            // order, for example two errors for id 7 give "A\r\nB".
                            msg.ErrorMessage = msg.ErrorMessage + "\r\n" + errorMessages.Message;
                            posExists = true;
                            break;
                        }
                    }
                    if (!posExists)
                    {
                        uniqueEmployeeIDs.Add(new PayevntEmpErrorMessage { PayevntEmpId = pos, ErrorMessage = errorMessages.Message });
                    }
                }
                foreach (var uniqueEmpErrorMessages in uniqueEmployeeIDs)
                {
                    // now go through each unique pay event emp entry and save all the error messages for that the the error field in the pay event emp table
                    wePayEvnt0003EmpController.SaveWePayEvntEmp0003Message(uniqueEmpErrorMessages.PayevntEmpId, uniqueEmpErrorMessages.ErrorMessage);
                }
            }
            // unknown situation that should not happen
            else
            {
                // Any status outside the listed set leaves the pay event and employee rows
                // unchanged.
                return;
            }
        }
    }
}
