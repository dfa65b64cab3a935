/*
 * Runs one request to the SC payroll reporting service for a stored SBR header record, or writes
 * that record's payload to a file. The constructor picks a database context from DbType, settles
 * the service type from Option, FileName and the header record, and then builds the connection
 * with the RequestURI that setting ServiceType produced. ProcessRequest loads the payload and
 * dispatches on the service type. HandleSuperchoiceResponse turns each HTTP reply into a response
 * object or an exception. Results and errors are written back to the header and pay event through
 * Meridian or FenteVik controllers, chosen by DbType and the pay event type.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using WebApiViewModels.Utils;
using ClientServicesConfigLib;
using System.Xml.Serialization;
using WebApiViewModels.SuperChoice;
using System.Web.Http;
using DorriRex;
using EvlaVo;

namespace SbrConnectLib
{
    /// <summary>
    /// ProcessRequest returns Success, InvalidParamsError, UnauthorisedError, UnknownError or
    /// ExportXMLReportError.
    /// </summary>
    public enum BranelorExitCodes
    {
        Success = 0,
        InvalidParamsError = 1,
        DbConnectError = 2,
        HttpConnectError = 3,
        UnauthorisedError = 4,
        UnknownError = 10,
        ExportXMLReportError = 11,
        DataMappingError = 12
    }

    public delegate void progressLogsHandler(string progressLog);

    public delegate void LogErrorHandler(string errorMessage);

    public class SuperChoiceWorkFlow
    {
        /// <summary>
        /// Receives the full exception text from each catch block of ProcessRequest. It is invoked
        /// without a null check, so a handler has to be attached before a request that can fail.
        /// </summary>
        public progressLogsHandler progLogs;

        private SuperChoiceConnect scc;
        /// <summary>
        /// The field is static, so it is shared by every instance. LogMessage replaces the text
        /// rather than adding to it, so only the most recent error from the connection is kept.
        /// </summary>
        private static string _loggedString = "";

        public SuperChoiceParameters SuperChoiceParams { get; set; }
        /// <summary>
        /// Only one of the two contexts is created, the one matching DbType; the other stays null.
        /// </summary>
        private MeridianDbContext ctx;
        private FenteVikDbContext weCtx;


        public static void ResetLogMessage()
        {
            _loggedString = "";
        }

        private static void LogMessage(string logString)
        {
            _loggedString = logString;
        }

        private WebApiViewModels.PayrollViewModels.SbrHeader GetSbrHeaderById(int headerId)
        {
            WebApiViewModels.PayrollViewModels.SbrHeader sbrHeader = null;
            if (SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                sbrHeader = new DorriRex.Controllers.SbrController(ctx).GetSbrHeaderById(headerId);
            }
            else
            {
                sbrHeader = new EvlaVo.Controllers.WeSbrController(weCtx).GetSbrHeaderById(headerId);
            }
            return sbrHeader;

        }

        /// <summary>
        /// Maps the record status to a service type. Uploaded becomes SubmitUpdate when the trimmed
        /// ServiceType text is PAYEVNT0003U or PAYEVNT0004U, and SubmitReport otherwise. InProcess
        /// and PendingResponse become GetResult, and every other status becomes Unknown. The
        /// pre-submit types are never chosen here.
        /// </summary>
        private static SuperChoiceServiceTypes GetSuperChoiceServiceType(WebApiViewModels.PayrollViewModels.SbrHeader sbrheaderrec)
        {
            switch ((SbrEnums.SbrHeaderStatus)sbrheaderrec.Status)
            {
                case SbrEnums.SbrHeaderStatus.Uploaded:
                    // TrimEnd with a null array removes trailing white space, so stored padding
                    // such as "PAYEVNT0003U  " still matches.
                    if (sbrheaderrec.ServiceType.TrimEnd((char[])null) == "PAYEVNT0003U" || sbrheaderrec.ServiceType.TrimEnd((char[])null) == "PAYEVNT0004U")
                        return SuperChoiceServiceTypes.SubmitUpdate;
                    return SuperChoiceServiceTypes.SubmitReport;
                case SbrEnums.SbrHeaderStatus.InProcess:
                case SbrEnums.SbrHeaderStatus.PendingResponse:
                    return SuperChoiceServiceTypes.GetResult;
                default:
                    return SuperChoiceServiceTypes.Unknown;
            }
        }

        private SbrEnums.SbrPayEventTypes GetSbrPayEventTypesFromServiceType(string serviceType)
        {
            SbrEnums.SbrPayEventTypes eventType;
            // The parse is case-sensitive. Text that names no member, such as "payevnt0004", falls
            // back to PAYEVNT0003.
            if (Enum.TryParse(serviceType.TrimEnd((char[])null), out eventType))
                return eventType;
            return SbrEnums.SbrPayEventTypes.PAYEVNT0003;
        }
        /// <summary>
        /// The database type decides which context is built; every value other than Meridian is
        /// treated as the FenteVik database. The order matters: ServiceType must be settled before
        /// the connection is built, because its setter fills in the RequestURI that the connection
        /// takes.
        /// </summary>
        public SuperChoiceWorkFlow(SuperChoiceParameters superChoiceParams)
        {
            this.SuperChoiceParams = superChoiceParams;
            if (this.SuperChoiceParams.DbType == ClientServicesConfigLib.DbTypeEnum.Meridian.ToString())
            {
                ctx = new DorriRex.MeridianDbContext() { PayrollDatabaseName = superChoiceParams.DbName, PayrollServerName = superChoiceParams.DbServerName, PayrollPassword = superChoiceParams.DbPassword, PayrollUserName = superChoiceParams.DbUserName };

            }
            else
            {
                // The FenteVik context receives only DbName; the server, user and password
                // settings are used only for Meridian.
                this.weCtx = new EvlaVo.FenteVikDbContext() { WePayrollDbFullName = this.SuperChoiceParams.DbName};
            }
            
            if (this.SuperChoiceParams.Option == SuperChoiceOption.AuthenticateCredential)
            {
                // A header id of 0 makes ProcessRequest skip the payload lookup, and it makes
                // every save method skip writing.
                this.SuperChoiceParams.SbrHeaderId = 0;
                this.SuperChoiceParams.MessageId = "0";
                this.SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.AuthenticateCredential;
            }
            else if (this.SuperChoiceParams.FileName != "")
            {
                // Any FileName other than an empty string, null included, selects the export path.
                // ExportXMLReport has no case in SetRequestUri, so RequestURI is left unchanged.
                this.SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.ExportXMLReport;
                // Without a record the pay event type keeps its earlier value, which then decides
                // which controllers load the payload and save the results.
                WebApiViewModels.PayrollViewModels.SbrHeader sbrheaderrec = this.GetSbrHeaderById(this.SuperChoiceParams.SbrHeaderId);
                if (sbrheaderrec != null)
                    this.SuperChoiceParams.SbrPayEventType = this.GetSbrPayEventTypesFromServiceType(sbrheaderrec.ServiceType);
            }
            else
            {
                WebApiViewModels.PayrollViewModels.SbrHeader sbrheaderrec = this.GetSbrHeaderById(this.SuperChoiceParams.SbrHeaderId);
                if (sbrheaderrec != null)
                {
                    this.SuperChoiceParams.ServiceType = SuperChoiceWorkFlow.GetSuperChoiceServiceType(sbrheaderrec);
                    // MessageId is taken from the record's ReceiptId before the connection below
                    // is built, because the connection receives it as an argument.
                    this.SuperChoiceParams.MessageId = sbrheaderrec.ReceiptId;
                    this.SuperChoiceParams.SbrPayEventType = this.GetSbrPayEventTypesFromServiceType(sbrheaderrec.ServiceType);
                }
                else
                {
                    // With no record found, ProcessRequest returns InvalidParamsError and saves
                    // nothing.
                    this.SuperChoiceParams.ServiceType = SuperChoiceServiceTypes.Unknown;
                }
            }
                
            if(this.SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.ExportXMLReport)
            {
                // No connection is made for an export, so scc stays null on that path; this is why
                // ProcessRequest checks the service type before subscribing to it.
                this.scc = new SuperChoiceConnect(this.SuperChoiceParams.UserId, this.SuperChoiceParams.Password, this.SuperChoiceParams.ClientId, this.SuperChoiceParams.MessageId, this.SuperChoiceParams.ProductId, this.SuperChoiceParams.RequestURI, this.SuperChoiceParams.BmsVendor, this.SuperChoiceParams.BmsName, this.SuperChoiceParams.BmsVersion);
                
            }
        }

        /// <summary>
        /// The payload is loaded outside the try block, so an exception while loading it reaches
        /// the caller and is not saved to the header.
        /// </summary>
        public BranelorExitCodes ProcessRequest()
        {
            ResetLogMessage();
            if (this.SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.ExportXMLReport)
                scc.OnLogError += LogMessage;

            payrollReportingResponse response = null;
            string submittingPayload = "";

            // GetResult and the authentication call, which runs with header id 0, send no payload.
            // isUpdate is true only for the two U event types.
            if (this.SuperChoiceParams.ServiceType != SuperChoiceServiceTypes.GetResult && this.SuperChoiceParams.SbrHeaderId > 0)
                submittingPayload = GetPayloadFromSbrHeaderId(this.SuperChoiceParams.SbrHeaderId, this.SuperChoiceParams.SbrPayEventType == SbrEnums.SbrPayEventTypes.PAYEVNT0003U || this.SuperChoiceParams.SbrPayEventType == SbrEnums.SbrPayEventTypes.PAYEVNT0004U);

            try
            {
                switch (this.SuperChoiceParams.ServiceType)
                {
                    case SuperChoiceServiceTypes.AuthenticateCredential:
                        // Authentication uses the same GET call as GetResult; the difference lies
                        // only in the RequestURI the connection was built with.
                        response = GetPayrollReportResult();
                        break;
                    case SuperChoiceServiceTypes.SubmitReport:
                        response = SubmitPayrollReport(submittingPayload);
                        break;
                    case SuperChoiceServiceTypes.SubmitUpdate:
                        response = SubmitPayrollReport(submittingPayload);
                        break;
                    case SuperChoiceServiceTypes.PreSubmitReport:
                        response = SubmitPayrollReport(submittingPayload);
                        break;
                    case SuperChoiceServiceTypes.PreSubmitUpdate:
                        response = SubmitPayrollReport(submittingPayload);
                        break;
                    case SuperChoiceServiceTypes.GetResult:
                        response = GetPayrollReportResult();
                        break;
                    case SuperChoiceServiceTypes.ExportXMLReport:
                        // The response below is built locally to mark the export; it does not come
                        // from the service.
                        BranelorExitCodes exCode = ExportPayrollReport(submittingPayload, this.SuperChoiceParams.FileName);
                        response = new payrollReportingResponse()
                        {
                            messageStatus = messageStatus.EXPORTED_FOR_SUBMISSION
                        };
                        // The record is marked as exported only when writing the file succeeded;
                        // otherwise the error saved by the export is kept.
                        if (exCode == BranelorExitCodes.Success)
                        {
                            SaveResponseToSbrHeader(this.SuperChoiceParams.SbrHeaderId, response, submittingPayload);
                            this.SavePayEvntExportMsgToPayEvent(this.SuperChoiceParams.SbrHeaderId, "PAYEVNT EXPORTED");
                        }
                        // The exit code of the write is returned, so the general save after the
                        // switch is not reached.
                        return exCode;
                    case SuperChoiceServiceTypes.Unknown:
                        // SubmitDelete and ExportPayload have no case here, so they leave response
                        // null and end with Success without saving anything.
                        return BranelorExitCodes.InvalidParamsError;
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                // This exception comes from HandleSuperchoiceResponse for a 401 or 403 reply.
                SaveExceptionToSbrHeader(this.SuperChoiceParams.SbrHeaderId, "Unauthorized", "Service Type " + this.SuperChoiceParams.ServiceType.ToString(), submittingPayload);
                this.progLogs(ex.ToString());
                return BranelorExitCodes.UnauthorisedError;
            }
            catch (HttpResponseException ex)
            {
                // When the exception carries no response, the error is only logged and not saved
                // to the header.
                if (ex.Response != null)
                    SaveExceptionToSbrHeader(this.SuperChoiceParams.SbrHeaderId, ex.Response.ReasonPhrase, ex.Response.Content.ReadAsStringAsync().Result, submittingPayload);
                this.progLogs(ex.ToString());
                return BranelorExitCodes.UnknownError;
            }
            catch (Exception ex)
            {
                SaveExceptionToSbrHeader(this.SuperChoiceParams.SbrHeaderId, ex.Message, "Service Type " + this.SuperChoiceParams.ServiceType.ToString() + "\r\n" + ex.ToString(), submittingPayload);
                this.progLogs(ex.ToString());
                return BranelorExitCodes.UnknownError;
            }

            // A successful reply with an empty body yields null, which saves nothing but still
            // returns Success.
            if (response != null)
            {
                SaveResponseToSbrHeader(this.SuperChoiceParams.SbrHeaderId, response, submittingPayload);
                SaveResponseToPayEvent(this.SuperChoiceParams.SbrHeaderId, response);
            }

            return BranelorExitCodes.Success;
        }

        /// <summary>
        /// The 0004 event types use the 0004 controller; every other type uses the 0003 controller.
        /// </summary>
        public string GetPayloadFromSbrHeaderId(int headerId, bool isUpdate)
        {
            // DbType decides whether the DorriRex or EvlaVo controllers are used. The isUpdate
            // flag is passed through unchanged.
            if(this.SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
            {
                switch (this.SuperChoiceParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        return new DorriRex.Controllers.SuperChoiceController0004(this.ctx).GetPayEvnt0004BySbrHeaderId(headerId, isUpdate);
                    default:
                        return new DorriRex.Controllers.SuperChoiceController(this.ctx).GetPayEvnt003BySbrHeaderId(headerId, isUpdate);
                }
               
            }
            else
            {
                switch (this.SuperChoiceParams.SbrPayEventType)
                {
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                    case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                        return new EvlaVo.Controllers.WeSuperChoiceController0004(this.weCtx).GetPayEvnt0004BySbrHeaderId(headerId, isUpdate);
                    default:
                        return new EvlaVo.Controllers.WeSuperChoiceController(this.weCtx).GetPayEvnt003BySbrHeaderId(headerId, isUpdate);
                }
            }
                

        }

        public BranelorExitCodes ExportPayrollReport(string payload, string filename)
        {
            try
            {
                // Creates the file or overwrites it. Any failure, such as a missing directory, is
                // saved to the header and reported as ExportXMLReportError instead of being
                // thrown.
                System.IO.File.WriteAllText(filename, payload);
                return BranelorExitCodes.Success;
            }
            catch (Exception ex)
            {
                SaveExceptionToSbrHeader(this.SuperChoiceParams.SbrHeaderId, ex.Message, "Service Type " + this.SuperChoiceParams.ServiceType.ToString() + "\r\n" + ex.Message, payload);
                return BranelorExitCodes.ExportXMLReportError;
            }
        }

        public payrollReportingResponse SubmitPayrollReport(string payload)
        {
            // Any exception raised while handling the reply goes up to ProcessRequest, which
            // records it.
            return HandleSuperchoiceResponse(scc.PostPayload(payload));
        }

        public payrollReportingResponse GetPayrollReportResult()
        {
            return HandleSuperchoiceResponse(scc.GetAsyncResponse());
        }

        /// <summary>
        /// A success with an empty body gives null, and a success with a body is read as XML. A 401
        /// or 403 reply throws UnauthorizedAccessException with the status and the body. A 400
        /// reply that has a body is read as XML and returned as a normal response, so the rejection
        /// is saved like a result. A 400 with an empty body, and every other status, throws
        /// HttpResponseException.
        /// </summary>
        private static payrollReportingResponse HandleSuperchoiceResponse(HttpResponseMessage resp)
        {
            if (resp.IsSuccessStatusCode)
            {
                if (resp.Content.ReadAsStringAsync().Result == "")
                    return null;
                var s = new XmlSerializer(typeof(payrollReportingResponse));
                return (payrollReportingResponse)s.Deserialize(resp.Content.ReadAsStreamAsync().Result);
            }
            if (resp.StatusCode == HttpStatusCode.Forbidden || resp.StatusCode == HttpStatusCode.Unauthorized)
            {
                var o = resp.Content.ReadAsStringAsync().Result;
                throw new UnauthorizedAccessException(resp.StatusCode.ToString() + ". Error: " + o);
            }
            if (resp.StatusCode == HttpStatusCode.BadRequest)
            {
                if (resp.Content.ReadAsStringAsync().Result != "")
                {
                    var s = new XmlSerializer(typeof(payrollReportingResponse));
                    return (payrollReportingResponse)s.Deserialize(resp.Content.ReadAsStreamAsync().Result);
                }
                throw new HttpResponseException(resp);
            }
            throw new HttpResponseException(resp);
        }

        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            // Header ids of 0 or below, as used by the authentication call, are never written to.
            if(sbrHeaderId > 0)
            {
                if (this.SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new DorriRex.Controllers.SuperChoiceController0004(this.ctx).SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                        default:
                            new DorriRex.Controllers.SuperChoiceController(this.ctx).SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                    }
                }
                else
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new EvlaVo.Controllers.WeSuperChoiceController0004(this.weCtx).SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                        default:
                            new EvlaVo.Controllers.WeSuperChoiceController(this.weCtx).SaveExceptionToSbrHeader(sbrHeaderId, shortError, detailedError, payload);
                            break;
                    }
                }
                    
            }
        }

        public void SaveResponseToSbrHeader(int sbrHeaderId, payrollReportingResponse response, string payload)
        {
            // A null response, as given by an empty successful reply, is not written.
            if (sbrHeaderId > 0 && response != null)
            {
                // For the Meridian database this always uses the 0003 controller, even for the 0004
                // event types, unlike the other save methods.
                if (this.SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    new DorriRex.Controllers.SuperChoiceController(this.ctx).SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                }
                else
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new EvlaVo.Controllers.WeSuperChoiceController0004(this.weCtx).SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                            break;
                        default:
                            new EvlaVo.Controllers.WeSuperChoiceController(this.weCtx).SaveResponseToSbrHeader(sbrHeaderId, response, payload);
                            break;
                    }
                }
                    
            }
        }

        public void SaveResponseToPayEvent(int sbrHeaderId, payrollReportingResponse response)
        {
            // Uses the same guard as SaveResponseToSbrHeader. Unlike that method, it picks the
            // 0004 controller for Meridian as well.
            if (sbrHeaderId > 0 && response != null)
            {
                if (this.SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new DorriRex.Controllers.SuperChoiceController0004(this.ctx).SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                        default:
                            new DorriRex.Controllers.SuperChoiceController(this.ctx).SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                    }
                }
                else
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new EvlaVo.Controllers.WeSuperChoiceController0004(this.weCtx).SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                        default:
                            new EvlaVo.Controllers.WeSuperChoiceController(this.weCtx).SaveResponseToPayEvent(sbrHeaderId, response);
                            break;
                    }
                }
                    
            }
        }

        /// <summary>
        /// Only the Meridian database is handled; for FenteVik the message is not saved.
        /// </summary>
        public void SavePayEvntExportMsgToPayEvent(int sbrHeaderId, string msg)
        {
            // A null message is skipped, but an empty string is still written.
            if (sbrHeaderId > 0 && msg != null)
            {
                if (this.SuperChoiceParams.DbType == DbTypeEnum.Meridian.ToString())
                {
                    switch (this.SuperChoiceParams.SbrPayEventType)
                    {
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004:
                        case SbrEnums.SbrPayEventTypes.PAYEVNT0004U:
                            new DorriRex.Controllers.SuperChoiceController0004(this.ctx).SavePayEvntExportMsgToPayEvent(sbrHeaderId, msg);
                            break;
                        default:
                            new DorriRex.Controllers.SuperChoiceController(this.ctx).SavePayEvntExportMsgToPayEvent(sbrHeaderId, msg);
                            break;
                    }
                }    
                    
            }
        }
    }
}
