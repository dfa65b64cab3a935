/*
 * Bridges SuperChoice payroll reporting with the SBR tables: it builds the pay-event payload for
 * an SBR header and records what comes back. GetPayEvnt003BySbrHeaderId joins the parent and
 * employee XBRL fragments behind Record_Delimiter elements whose DocumentIDs take the form
 * payEventId.0 and payEventId.employeeId. SaveResponseToPayEvent later uses those same IDs to
 * route SuperChoice errors to the pay event or to an employee, while other methods store a
 * response or exception as a new SBR connection on the header. Methods that touch the database
 * each open their own controllers on the context held in _ctx.
 */
using WebApiViewModels.SuperChoice;
using DorriRex.Managers;
using NHibernate;
using System;
using System.Collections.Generic;
using System.Text;
using WebApiViewModels.PayrollViewModels;
using System.Xml.Serialization;
using SbrConnectUtilsLib;
using WebApiViewModels.Utils;
using DorriRex.Controllers;
using DorriRex.Utils;
using System.Linq;
using System.Globalization;

namespace DorriRex.Controllers
{
    public class SuperChoiceController
    {
        /// <summary>
        /// Only the context is kept; each method that touches the database builds its own
        /// controllers from it.
        /// </summary>
        private MeridianDbContext _ctx;

        public SuperChoiceController(MeridianDbContext dbContext)
        {
            _ctx = dbContext;
        }

        /// <summary>
        /// Test and live statuses map alike except the NEW pair: OUTBOUND_MESSAGE_NEW gives
        /// StpInformationError while TESTING_OUTBOUND_MESSAGE_NEW gives SbrConnectError. Any status
        /// not listed becomes UnknownError.
        /// </summary>
        SbrEnums.SbrHeaderStatus MapSuperChoiceStatusToSageSbrHeaderStatus(messageStatus status)
        {
            switch (status)
            {
                case (messageStatus.OUTBOUND_MESSAGE_START):
                    return SbrEnums.SbrHeaderStatus.SbrConnected;
                case (messageStatus.TESTING_OUTBOUND_MESSAGE_START):
                    return SbrEnums.SbrHeaderStatus.SbrConnected;
                case (messageStatus.OUTBOUND_MESSAGE_END):
                    return SbrEnums.SbrHeaderStatus.Sent;
                case (messageStatus.OUTBOUND_MESSAGE_FAILED):
                    return SbrEnums.SbrHeaderStatus.SbrConnectError;
                case (messageStatus.OUTBOUND_MESSAGE_WARNING):
                    return SbrEnums.SbrHeaderStatus.SentWithWarnings;
                case (messageStatus.TESTING_OUTBOUND_MESSAGE_END):
                    return SbrEnums.SbrHeaderStatus.Sent;
                case (messageStatus.TESTING_OUTBOUND_MESSAGE_WARNING):
                    return SbrEnums.SbrHeaderStatus.SentWithWarnings;
                case (messageStatus.TESTING_OUTBOUND_MESSAGE_FAILED):
                    return SbrEnums.SbrHeaderStatus.SbrConnectError;
                case (messageStatus.OUTBOUND_MESSAGE_NEW):
                    return SbrEnums.SbrHeaderStatus.StpInformationError;
                case (messageStatus.TESTING_OUTBOUND_MESSAGE_NEW):
                    return SbrEnums.SbrHeaderStatus.SbrConnectError;
                case (messageStatus.INBOUND_MESSAGE_START):
                    return SbrEnums.SbrHeaderStatus.Sending;
                case (messageStatus.INBOUND_MESSAGE_END):
                    return SbrEnums.SbrHeaderStatus.ResponseReceived;
                case (messageStatus.EXPORTED_FOR_SUBMISSION):
                    return SbrEnums.SbrHeaderStatus.PayEvntExported;
                default:
                    return SbrEnums.SbrHeaderStatus.UnknownError;
            }
        }
        /// <summary>
        /// Lower-casing first matters because .NET's ToTitleCase leaves words written wholly in
        /// capitals unchanged; e.g. OUTBOUND_MESSAGE_END becomes outbound message end and then
        /// Outbound Message End. A null value throws NullReferenceException.
        /// </summary>
        public string ToTitleCase(string value)
        {
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(value.Replace('_', ' ').ToLower());
        }

        /// <summary>
        /// Builds one XML string: a PARENT delimiter for the pay event followed by its fragment,
        /// then a CHILD delimiter and fragment for each employee. A missing header makes the
        /// SbrDocumentId access throw NullReferenceException.
        /// </summary>
        public string GetPayEvnt003BySbrHeaderId(int sbrHeaderId, bool isUpdate)
        {
            string payEvntXbrlFrag = "";
            List<string> payEvntEmpFrag = new List<string>();
            List<int> empIds = new List<int>();

            using SbrController sbrController = new SbrController(_ctx);
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            PayEvnt0003Controller payEvnt0003Controller = new PayEvnt0003Controller(sbrController.MeridianDbContext);
            try
            {
                // The header's SbrDocumentId is the pay event id; the call fills the parent
                // fragment, the employee fragments and the employee ids.
                payEvnt0003Controller.ReadPayEvntFromPayEventId(sbrHeader.SbrDocumentId, isUpdate, out payEvntXbrlFrag, out payEvntEmpFrag, out empIds);
            }
            finally
            {
                // This controller is disposed here; the SbrController above is disposed on return.
                payEvnt0003Controller.Dispose();
            }

            string payEvntId = sbrHeader.SbrDocumentId.ToString();
            StringBuilder fullXmlFrags = new StringBuilder();
            // The parent DocumentID is the pay event id with .0 appended, e.g. 57.0;
            // SaveResponseToPayEvent recognises parent errors by this exact form.
            fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}", "<Record_Delimiter DocumentID=\"", payEvntId, 0, "\" DocumentType=\"PARENT\" DocumentName=\"PAYEVNT\" RelatedDocumentID=\"\"/>", payEvntXbrlFrag);

            // payEvntEmpFrag and empIds are read as parallel lists: fragment i belongs to employee
            // empIds[i], and a shorter empIds list throws ArgumentOutOfRangeException.
            for (int i = 0; i < payEvntEmpFrag.Count; i++)
            {
                // With pay event 57 and employee 12 this writes DocumentID 57.12 and
                // RelatedDocumentID 57.0, linking the child to its parent.
                fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}.{5}{6}{7}", "<Record_Delimiter DocumentID=\"", payEvntId, empIds[i].ToString(), "\" DocumentType=\"CHILD\" DocumentName=\"PAYEVNTEMP\" RelatedDocumentID=\"", payEvntId, 0, "\"/>", payEvntEmpFrag[i]);
            }
            // Windows line breaks are removed from the whole payload, fragments included; lone \n
            // characters remain.
            return fullXmlFrags.ToString().Replace("\r\n", "");
        }

        /// <summary>
        /// Records a failure without changing the header's Status: both messages are title-cased
        /// onto the header, and a connection row keeps them with the request payload. If no header
        /// has that id, nothing is saved and no error is raised.
        /// </summary>
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            using (SbrController sbrController = new SbrController(_ctx))
            {
                //save connection record
                SbrHeader sbrheader = sbrController.GetSbrHeaderById(sbrHeaderId);
                if (sbrheader != null)
                {
                    sbrheader.DetailedResponse = ToTitleCase(detailedError);
                    sbrheader.Response = ToTitleCase(shortError);
                    // Built after the header texts are set, since it copies the title-cased values
                    // from the header.
                    SbrConnection sbrconnection = new SbrConnection()
                    {
                        SbrHeaderId = sbrHeaderId,
                        Response = sbrheader.Response,
                        DetailedResponse = sbrheader.DetailedResponse,
                        ConnectionTime = DateTime.Now,
                        XbrlRequest = payload
                    };
                    sbrController.PostSbrConnection(sbrheader, sbrconnection);
                }
            }
        }

        /// <summary>
        /// Stores a SuperChoice response as the header's new status plus a connection row holding
        /// the serialized response and the request payload; a missing header is skipped silently.
        /// </summary>
        public void SaveResponseToSbrHeader(int sbrHeaderId, payrollReportingResponse response, string payload)
        {

            using (SbrController sbrController = new SbrController(_ctx))
            {
                //save connection record
                SbrHeader sbrheader = sbrController.GetSbrHeaderById(sbrHeaderId);
                if (sbrheader != null)
                {
                    SbrEnums.SbrHeaderStatus status = MapSuperChoiceStatusToSageSbrHeaderStatus(response.messageStatus);
                    // Both texts hold only the status name, e.g. OUTBOUND_MESSAGE_WARNING gives
                    // Outbound Message Warning; error details in the response are not copied onto
                    // the header.
                    sbrheader.DetailedResponse = ToTitleCase(response.messageStatus.ToString());
                    sbrheader.Response = ToTitleCase(response.messageStatus.ToString());
                    // Status must be set before the connection is built, because ConnectionStatus
                    // copies it from the header.
                    sbrheader.Status = (int)status;

                    XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                    ns.Add("tns", "http://stp.superchoice.com.au/integration/v1/stpResponse");
                    SbrConnection sbrconnection = new SbrConnection()
                    {
                        XbrlResponse = SbrUtils.SerializeToString(typeof(payrollReportingResponse), response, ns),
                        SbrHeaderId = sbrHeaderId,
                        Response = sbrheader.Response,
                        ConnectionStatus = sbrheader.Status,
                        DetailedResponse = sbrheader.DetailedResponse,
                        ConnectionTime = DateTime.Now,
                        XbrlRequest = payload
                    };
                    sbrController.PostSbrConnection(sbrheader, sbrconnection);
                }
            }
        }
        /// <summary>
        /// Saves a free-text message against the pay event behind an SBR header, throwing
        /// ArgumentException when the header does not exist. The using declarations dispose all
        /// three controllers when the method returns, in reverse order of creation.
        /// </summary>
        public void SavePayEvntExportMsgToPayEvent(int sbrHeaderId, string msg)
        {
            using SbrController mainSbrController = new SbrController(_ctx);
            using PayEvnt0003Controller payEvnt0003Controller = new PayEvnt0003Controller(_ctx);
            using SbrController sbrController = new SbrController(_ctx);
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }
            int payEventId = sbrHeader.SbrDocumentId;

            payEvnt0003Controller.SavePayEvnt0003Message(payEventId, msg);
        }
        /// <summary>
        /// Spreads the errors of a SuperChoice response over the pay event and its employees, one
        /// CRLF-joined message per target. Parent text comes from employer errors if present,
        /// otherwise from parent entries in payrollReportingErrors; employee text comes from
        /// response.employees if present, otherwise from child entries in payrollReportingErrors.
        /// </summary>
        public void SaveResponseToPayEvent(int sbrHeaderId, payrollReportingResponse response)
        {
            using SbrController mainSbrController = new SbrController(_ctx);
            using PayEvnt0003Controller payEvnt0003Controller = new PayEvnt0003Controller(_ctx);
            using SbrController sbrController = new SbrController(_ctx);
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            string msg = "";
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }
            int payEventId = sbrHeader.SbrDocumentId;
            // Employer errors take priority: when this list exists, the parent entries in
            // payrollReportingErrors are not read.
            if (response.employer != null && response.employer.payrollReportingEmployerErrors != null)
            {
                // Errors with a null or empty code are dropped, so the last fallback below always
                // has text.
                var employerErrors = response.employer.payrollReportingEmployerErrors.Where(e => e.errorCode != null && e.errorCode != "");
                msg = "";
                foreach (var error in employerErrors)
                {
                    if (!string.IsNullOrEmpty(msg))
                    {
                        msg += "\r\n";
                    }
                    // Each error contributes its most detailed text: detailedDescription, else
                    // shortDescription, else errorCode.
                    if (!string.IsNullOrEmpty(error.detailedDescription))
                        msg += ParseSuperChoiceErrorMessage(error.detailedDescription);
                    else if (!string.IsNullOrEmpty(error.shortDescription))
                        msg += ParseSuperChoiceErrorMessage(error.shortDescription);
                    else if (!string.IsNullOrEmpty(error.errorCode))
                        msg += ParseSuperChoiceErrorMessage(error.errorCode);
                }
                if (!string.IsNullOrEmpty(msg))
                {
                    payEvnt0003Controller.SavePayEvnt0003Message(payEventId, msg);
                }
            }
            else if (response.payrollReportingErrors != null)
            {
                // Parent errors are those with no documentID or with exactly the parent id, e.g.
                // 57.0 for pay event 57.
                var payrollReportingErrors = response.payrollReportingErrors.Where(e => e.documentID == null || e.documentID == payEventId.ToString() + ".0"); //parent
                msg = "";
                foreach (var payrollReportingError in payrollReportingErrors)
                {
                    foreach (var error in payrollReportingError.errors)
                    {
                        if (!string.IsNullOrEmpty(msg))
                        {
                            msg += "\r\n";
                        }
                        msg += ParseSuperChoiceErrorMessage(error);
                    }
                }
                if (!string.IsNullOrEmpty(msg))
                {
                    payEvnt0003Controller.SavePayEvnt0003Message(payEventId, msg);
                }
            }
            if (response.employees != null)
            {
                var employees = response.employees.Where(e => e.payrollReportingEmployeeErrors != null && !string.IsNullOrEmpty(e.documentID));
                foreach (var employee in employees)
                {
                    msg = "";
                    // The employee id is the text after the first dot, e.g. 57.12 gives 12; with
                    // no dot IndexOf returns -1, i becomes 0 and the whole id is taken.
                    // Convert.ToInt32 throws FormatException when that text is not a whole number.
                    var i = employee.documentID.IndexOf('.') + 1;
                    var empId = employee.documentID.Substring(i);
                    foreach (var emp_error in employee.payrollReportingEmployeeErrors)
                    {
                        if (!string.IsNullOrEmpty(msg))
                        {
                            msg += "\r\n";
                        }
                        if (!string.IsNullOrEmpty(emp_error.detailedDescription))
                            msg += ParseSuperChoiceErrorMessage(emp_error.detailedDescription);
                        else if (!string.IsNullOrEmpty(emp_error.shortDescription))
                            msg += ParseSuperChoiceErrorMessage(emp_error.shortDescription);
                        else if (!string.IsNullOrEmpty(emp_error.errorCode))
                            msg += ParseSuperChoiceErrorMessage(emp_error.errorCode);
                    }
                    // Unlike the other branches, this saves even when msg is empty, for example
                    // when the employee's error list is empty.
                    payEvnt0003Controller.SavePayEvntEmp0003Message(Convert.ToInt32(empId), msg);
                }
            }
            else
            {
                if (response.payrollReportingErrors != null)
                {
                    // Only reached when response.employees is null. Child entries are those whose
                    // documentID differs from the parent one, ordered as strings, so 57.100 sorts
                    // before 57.12.
                    var payrollReportingErrors = response.payrollReportingErrors.Where(e => !string.IsNullOrEmpty(e.documentID) && e.documentID != payEventId.ToString() + ".0")   //child
                        .OrderBy(e => e.documentID);
                    msg = "";
                    foreach (var payrollReportingError in payrollReportingErrors)
                    {
                        var i = payrollReportingError.documentID.IndexOf('.') + 1;
                        var empId = payrollReportingError.documentID.Substring(i);
                        msg = "";
                        foreach (var error in payrollReportingError.errors)
                        {
                            if (!string.IsNullOrEmpty(msg))
                            {
                                msg += "\r\n";
                            }
                            msg += ParseSuperChoiceErrorMessage(error);
                        }
                        if (!string.IsNullOrEmpty(msg))
                        {
                            payEvnt0003Controller.SavePayEvntEmp0003Message(Convert.ToInt32(empId), msg);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Turns a SuperChoice error text into a readable message; for XML Schema validation
        /// errors, which start with cvc-, it drops the code up to the first colon, e.g.
        /// cvc-complex-type.2.4.a: Invalid content becomes Invalid content after trimming.
        /// </summary>
        public string ParseSuperChoiceErrorMessage(string errorMsg)
        {
            try
            {
                string msg = "";
                if (errorMsg.StartsWith("cvc-"))
                {
                    var index = errorMsg.IndexOf(':') + 1;
                    msg = errorMsg.Substring(index);
                }
                else
                {
                    msg = errorMsg;
                }
                // Removes the q1: prefix and the #AnonType_ marker and decodes the five XML
                // entities. &amp; is decoded after &quot;, so "&amp;quot;" becomes "&quot;" rather
                // than a double quote.
                msg = msg.Trim().Replace("q1:", "").Replace("&quot;", "\"").Replace("&amp;", "&").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&apos;", "'").Replace("#AnonType_", "");
                return msg;
            }
            catch
            {
                return errorMsg;
            }
        }
    }
}
