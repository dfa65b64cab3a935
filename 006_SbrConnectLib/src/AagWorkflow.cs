/*
 * Runs one AAG request for a payroll SBR header. The constructor chooses a database context, loads
 * the header, and writes the derived service type, message id and pay event type onto the shared
 * parameters. ProcessRequest then obtains credentials through AagAuthentication and either builds
 * and lodges a payload or queries the result of an earlier lodgement, recording the outcome back
 * on the header. Each database step branches on the database type: Meridian controllers use ctx
 * and We-prefixed controllers use weCtx. Within each branch, the pay event type selects the 0003
 * or 0004 controller. Failures are stored on the header and logged through progLogs, and an exit
 * code is returned instead of an exception.
 */
using System;
using System.Threading.Tasks;
using ClientServicesConfigLib;
using DorriRex;
using DorriRex.Controllers;
using SbrConnectUtilsLib;
using EvlaVo;
using EvlaVo.Controllers;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.Utils;

namespace SbrConnectLib
{
    public class AagWorkflow
    {
        /// <summary>
        /// The constructor sets only one of ctx and weCtx, matching AagParams.DbType; the other
        /// stays null.
        /// </summary>
        readonly MeridianDbContext ctx;
        FenteVikDbContext weCtx;
        public SuperChoiceParameters AagParams { get; set; }
        /// <summary>
        /// Every catch block in ProcessRequest invokes this without a null check, so it must be
        /// assigned before any request that can fail.
        /// </summary>
        public progressLogsHandler progLogs;

        private SbrHeader GetSbrHeaderById(int headerId)
        {

            SbrHeader sbrheaderrec = null;
            // Reads the header through the controller that matches the database type, using
            // whichever context the constructor created.
            if (AagParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                var sbrController = new SbrController(ctx);
                sbrheaderrec = sbrController.GetSbrHeaderById(headerId);
            }
            else
            {
                var sbrController = new WeSbrController(weCtx);
                sbrheaderrec = sbrController.GetSbrHeaderById(headerId);
            }

            return sbrheaderrec;

        }

        private static SuperChoiceServiceTypes GetSuperChoiceServiceType(SbrHeader sbrheaderrec)
        {
            var sbrheaderstatus = (SbrEnums.SbrHeaderStatus) sbrheaderrec.Status;
            switch (sbrheaderstatus)
            {
                case SbrEnums.SbrHeaderStatus.Created:
                {
                    // TrimEnd removes trailing padding, so a stored "PAYEVNT0004U  " still selects
                    // SubmitUpdate; any other created header is submitted as a new report.
                    if (sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0003U" || sbrheaderrec.ServiceType.TrimEnd() == "PAYEVNT0004U")
                    {
                        return SuperChoiceServiceTypes.SubmitUpdate;
                    }
                    //for report submission of new payevents
                    return SuperChoiceServiceTypes.SubmitReport;
                }
                // Submitted and Failed headers are queried for their result rather than lodged
                // again.
                case SbrEnums.SbrHeaderStatus.Submitted:
                case SbrEnums.SbrHeaderStatus.Failed:
                {
                    return SuperChoiceServiceTypes.GetResult;
                }
            }
            // Any other status yields Unknown, which ProcessRequest rejects as invalid parameters.
            return SuperChoiceServiceTypes.Unknown;

        }

        private WebApiViewModels.Utils.SbrEnums.SbrPayEventTypes GetSbrPayEventTypesFromServiceType(string serviceType)
        {
            //extract enum from trimmed end of serviceType
            WebApiViewModels.Utils.SbrEnums.SbrPayEventTypes payEventType;
            // This overload of Enum.TryParse is case sensitive. A value it cannot match falls back
            // to PAYEVNT0001, which the later switches send to the 0003 controllers through their
            // default branch.
            if (Enum.TryParse(serviceType.TrimEnd(), out payEventType))
            {
                return payEventType;
            }
            return WebApiViewModels.Utils.SbrEnums.SbrPayEventTypes.PAYEVNT0001;
        }

        public AagWorkflow(SuperChoiceParameters aagParams)
        {
            AagParams = aagParams;
            // Any FileName other than the empty string is rejected, so callers that are not
            // exporting must pass "".
            if (AagParams.FileName != "")
            {
                throw new Exception("Access ATO Gateway (AAG) doesn't support exporting payloads.");
            }
            if(AagParams.DbType == DbTypeEnum.Meridian.ToString()) {
                ctx = new MeridianDbContext()
                {
                    PayrollDatabaseName = aagParams.DbName, 
                    PayrollServerName = aagParams.DbServerName,
                    PayrollPassword = aagParams.DbPassword,
                    PayrollUserName = aagParams.DbUserName
                };
            } else
            {
                this.weCtx = new FenteVikDbContext
                {
                    WePayrollDbFullName = this.AagParams.DbName
                };
            }

            // A credential check loads no header, so the ids are zeroed.
            if (AagParams.Option == SuperChoiceOption.AuthenticateCredential)
            {
                AagParams.SbrHeaderId = 0;
                AagParams.MessageId = "0";
                AagParams.ServiceType = SuperChoiceServiceTypes.AuthenticateCredential;
                // Returning here skips the header lookup, so SbrPayEventType keeps whatever value
                // the caller supplied.
                return;
            }
            
            var sbrheaderrec = GetSbrHeaderById(AagParams.SbrHeaderId);
            if (sbrheaderrec != null)
            {
                AagParams.ServiceType = GetSuperChoiceServiceType(sbrheaderrec);
                AagParams.MessageId = sbrheaderrec.ReceiptId;
                AagParams.SbrPayEventType = GetSbrPayEventTypesFromServiceType(sbrheaderrec.ServiceType);
            }
            else {
                // A missing header leaves MessageId and SbrPayEventType untouched, and
                // ProcessRequest then returns InvalidParamsError.
                AagParams.ServiceType = SuperChoiceServiceTypes.Unknown;
            }
        }

        public BranelorExitCodes ProcessRequest()
        {
            string requestPayload = "";
            // standard check for all operations
            if (AagParams.ServiceType == SuperChoiceServiceTypes.ExportXMLReport || AagParams.ServiceType == SuperChoiceServiceTypes.Unknown)
            {
                // Refused before any credentials are fetched or anything is written to a header.
                return BranelorExitCodes.InvalidParamsError;
            }

            try
            {
                // Credential checks pass testConnectionOnly, which forces a fresh token and skips
                // the subscription id. This call must run before payload building, because it sets
                // AagParams.SoftwareSubscriptionId, which GetPayloadFromSbrHeaderId embeds in the
                // payload.
                var aagRegistrationCredentials = AagAuthentication.RetrieveAuthDetails(AagParams, AagParams.ServiceType == SuperChoiceServiceTypes.AuthenticateCredential);
                
                if (AagParams.ServiceType == SuperChoiceServiceTypes.AuthenticateCredential)
                {
                    // we don't need to do anything else.
                    return BranelorExitCodes.Success;
                }
                
                var aagc = new AagConnect(AagParams.AagAuthUrl, AagParams.AagRootUrl);

                switch (AagParams.ServiceType)
                {
                    case SuperChoiceServiceTypes.SubmitReport:
                    case SuperChoiceServiceTypes.SubmitUpdate:
                    case SuperChoiceServiceTypes.SubmitDelete:
                    // SubmitDelete and ExportPayload share the submit path; only SubmitUpdate
                    // passes isUpdate as true.
                    case SuperChoiceServiceTypes.ExportPayload:
                    {
                        // A zero header id lodges nothing, and the method still returns Success.
                        if (AagParams.SbrHeaderId > 0)
                        {
                            requestPayload = GetPayloadFromSbrHeaderId(AagParams.SbrHeaderId, AagParams.ServiceType == SuperChoiceServiceTypes.SubmitUpdate);
                            SubmitPayrollReport(requestPayload, aagc, aagRegistrationCredentials.Token);
                        }

                        break;
                    }
                    case SuperChoiceServiceTypes.GetResult:
                    {
                        // MessageId holds the header's ReceiptId, loaded in the constructor, and
                        // serves here as the lodgement request id.
                        GetPayrollReportResult(AagParams.MessageId, aagc, aagRegistrationCredentials.Token);
                        break;
                    }

                    default:
                        break;
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                // Raised by AagAuthentication, which wraps every authentication failure in this
                // type.
                SaveExceptionToSbrHeader(AagParams.SbrHeaderId, "Unauthorized", "Service Type " + AagParams.ServiceType.ToString(), requestPayload);
                progLogs.Invoke(ex.ToString());
                return BranelorExitCodes.UnauthorisedError;
            }
            catch (System.Web.Http.HttpResponseException ex)
            {
                if (ex.Response != null)
                {
                    // The reason phrase becomes the short error and the response body the detailed
                    // error; the body is read synchronously.
                    SaveExceptionToSbrHeader(AagParams.SbrHeaderId, ex.Response.ReasonPhrase, ex.Response.Content.ReadAsStringAsync().Result, requestPayload);
                }
                progLogs.Invoke(ex.ToString());
                return BranelorExitCodes.UnknownError;
            }
            catch (Exception ex)
            {
                // The detailed error is the service type followed by the full exception text.
                SaveExceptionToSbrHeader(AagParams.SbrHeaderId, ex.Message, "Service Type " + AagParams.ServiceType.ToString() + "\r\n" + ex.ToString(), requestPayload);
                progLogs.Invoke(ex.ToString());
                return BranelorExitCodes.UnknownError;
            }

            return BranelorExitCodes.Success;
        }

        /// <summary>
        /// Chooses the payload builder by database type and pay event type; every value except
        /// PAYEVNT0004 and PAYEVNT0004U uses the 0003 builder.
        /// </summary>
        string GetPayloadFromSbrHeaderId(int headerId, Boolean isUpdate)
        {
            if (AagParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                switch (AagParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                    default:
                        {
                            var cont = new AagController0003(ctx);
                            return cont.GetPayEvnt0003BySbrHeaderId(headerId, isUpdate, AagParams.BmsName, AagParams.BmsVersion, AagParams.BmsVendor, AagParams.ProductId, AagParams.SoftwareSubscriptionId, AagParams.Abn);
                        }
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        {
                            var cont = new AagController0004(ctx);
                            return cont.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate, AagParams.BmsName, AagParams.BmsVersion, AagParams.BmsVendor, AagParams.ProductId, AagParams.SoftwareSubscriptionId, AagParams.Abn);
                        }
                }
            }
            else
            {
                switch (AagParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                    default:
                        {
                            var weCont = new WeAagController0003(weCtx);
                            return weCont.GetPayEvnt0003BySbrHeaderId(headerId, isUpdate, AagParams.BmsName, AagParams.BmsVersion, AagParams.BmsVendor, AagParams.ProductId, AagParams.SoftwareSubscriptionId, AagParams.Abn);
                        }
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        {
                            var weCont = new WeAagController0004(weCtx);
                            return weCont.GetPayEvnt0004BySbrHeaderId(headerId, isUpdate, AagParams.BmsName, AagParams.BmsVersion, AagParams.BmsVendor, AagParams.ProductId, AagParams.SoftwareSubscriptionId, AagParams.Abn);
                        }
                }

            }
        }

        private void SubmitPayrollReport(string payload, AagConnect aagc, string aagToken)
        {
            // Blocks until the lodgement call finishes; an unprocessable status throws out to
            // ProcessRequest. The result's ErrorMessage is passed as both the short and the
            // detailed response.
            var aagResult = aagc.DoLodge(payload, aagToken).ConfigureAwait(true).GetAwaiter().GetResult();
            SaveResponseToSbrHeader(AagParams.SbrHeaderId, aagResult.Status, aagResult.ErrorMessage, aagResult.ErrorMessage, payload, aagResult.ResponsePayload, aagResult.ReceiptId);
        }

        private void GetPayrollReportResult(string requestId, AagConnect aagc, string aagToken)
        {

            var aagResult = aagc.DoQueryResult(requestId, aagToken).ConfigureAwait(true).GetAwaiter().GetResult();
            
            // A query passes no payload or receipt id, so those values are null for this save.
            SaveResponseToSbrHeader(AagParams.SbrHeaderId, aagResult.Status, aagResult.ErrorMessage, aagResult.ErrorMessage, null, aagResult.ResponsePayload, null);
            // Pay event rows are updated only when the query body deserialized to an object.
            if (aagResult.BatchLodgeQueryResponsePayload != null)
            {
                SaveResponseToPayEvent(AagParams.SbrHeaderId, aagResult);
            }
        }
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            // A header id of 0, as set for credential checks, writes nothing.
            if (sbrHeaderId > 0)
            {
                if (AagParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (AagParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                        default:
                            {
                                var cont = new AagController0003(ctx);
                                cont.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var cont = new AagController0004(ctx);
                                cont.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                    }
                }
                else
                {
                    switch (AagParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                        default:
                            {
                                var weCont = new WeAagController0003(weCtx);
                                weCont.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var weCont = new WeAagController0004(weCtx);
                                weCont.SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                                break;
                            }
                    }

                }
            }
        }

        /// <summary>
        /// Both branches use the 0004 controller whatever the pay event type, and a null response
        /// skips the save entirely.
        /// </summary>
        public void SaveResponseToSbrHeader(int sbrHeaderId, AagEnums.AagPayloadStatus status, string response, string detailedResponse, string payloadJson, string responseJson, string receiptId)
        {
            if (sbrHeaderId > 0 && response != null)
            {
                if (AagParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    var cont = new AagController0004(ctx);
                    cont.SaveResponseToSbrHeader(sbrHeaderId, status, response, detailedResponse, payloadJson, responseJson, receiptId);
                }
                else
                {
                    var cont = new WeAagController0004(weCtx);
                    cont.SaveResponseToSbrHeader(sbrHeaderId, status, response, detailedResponse, payloadJson, responseJson, receiptId);
                }
            }
        }

        public void SaveResponseToPayEvent(int sbrHeaderId, BatchLodgeQueryResult batchLodgeQueryResult)
        {
            // Repeats the null check made in GetPayrollReportResult, so the method also holds up
            // when called directly.
            if (sbrHeaderId > 0 && batchLodgeQueryResult.BatchLodgeQueryResponsePayload != null)
            {
                if (AagParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (AagParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                        default:
                            {
                                var cont = new AagController0003(ctx);
                                cont.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var cont = new AagController0004(ctx);
                                cont.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                    }
                }
                else
                {
                    //fentevik databases
                    switch (AagParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0003U:
                        default:
                            {
                                var weCont = new WeAagController0003(weCtx);
                                weCont.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            {
                                var weCont = new WeAagController0004(weCtx);
                                weCont.SaveResponseToPayEvent(sbrHeaderId, batchLodgeQueryResult);
                                break;
                            }
                    }
                }
            }
        }
    }
}
