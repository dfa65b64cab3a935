/*
 * Links a payroll reporting service's responses to the stored SBR headers and PAYEVNT 0003 pay
 * events. GetPayEvnt003BySbrHeaderId reads a header and its pay event fragments and joins them
 * into one delimited payload. SaveExceptionToSbrHeader and SaveResponseToSbrHeader record each
 * attempt as a new connection row on the header, and the latter also maps the message status to a
 * header status. SaveResponseToPayEvent spreads the cleaned error text over the pay event and its
 * employee rows. Every controller is created and disposed within a single method, so no state
 * carries from one call to the next.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml.Serialization;
using SbrConnectUtilsLib;
using WebApiViewModels.PayrollViewModels;
using WebApiViewModels.SuperChoice;
using WebApiViewModels.Utils;

namespace EvlaVo.Controllers
{
    /// <summary>
    /// Bridges SuperChoice responses and the stored SBR headers and PAYEVNT 0003 pay events of the
    /// FenteVik database; each call opens its own sessions from the shared context.
    /// </summary>
    public class WeSuperChoiceController
    {
        /// <summary>
        /// This is the only state the class keeps, and each method builds its controllers from it.
        /// </summary>
        protected FenteVikDbContext _ctx;

        public WeSuperChoiceController(FenteVikDbContext dbContext)
        {
            _ctx = dbContext;
        }

        /// <summary>
        /// Test and live statuses map to the same header status, except NEW, which maps to
        /// StpInformationError when live and SbrConnectError when testing. An export marks the
        /// header exported.
        /// </summary>
        SbrEnums.SbrHeaderStatus MapSuperChoiceStatusToSbrHeaderStatus(messageStatus status)
        {
            // A status without a case here gives UnknownError rather than throwing.
            switch (status)
            {
                case messageStatus.OUTBOUND_MESSAGE_START:
                case messageStatus.TESTING_OUTBOUND_MESSAGE_START:
                    return SbrEnums.SbrHeaderStatus.SbrConnected;
                case messageStatus.OUTBOUND_MESSAGE_END:
                case messageStatus.TESTING_OUTBOUND_MESSAGE_END:
                    return SbrEnums.SbrHeaderStatus.Sent;
                case messageStatus.OUTBOUND_MESSAGE_WARNING:
                case messageStatus.TESTING_OUTBOUND_MESSAGE_WARNING:
                    return SbrEnums.SbrHeaderStatus.SentWithWarnings;
                case messageStatus.OUTBOUND_MESSAGE_FAILED:
                case messageStatus.TESTING_OUTBOUND_MESSAGE_FAILED:
                case messageStatus.TESTING_OUTBOUND_MESSAGE_NEW:
                    return SbrEnums.SbrHeaderStatus.SbrConnectError;
                case messageStatus.OUTBOUND_MESSAGE_NEW:
                    return SbrEnums.SbrHeaderStatus.StpInformationError;
                case messageStatus.INBOUND_MESSAGE_START:
                    return SbrEnums.SbrHeaderStatus.Sending;
                case messageStatus.INBOUND_MESSAGE_END:
                    return SbrEnums.SbrHeaderStatus.ResponseReceived;
                case messageStatus.EXPORTED_FOR_SUBMISSION:
                    return SbrEnums.SbrHeaderStatus.PayEvntExported;
                default:
                    return SbrEnums.SbrHeaderStatus.UnknownError;
            }
        }

        /// <summary>
        /// "OUTBOUND_MESSAGE_FAILED" becomes "Outbound Message Failed". A null value throws.
        /// </summary>
        public string ToTitleCase(string value)
        {
            // The text is lowercased first because TextInfo.ToTitleCase leaves all-caps words as
            // they are; the invariant culture keeps the result independent of the server's
            // culture.
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(value.Replace('_', ' ').ToLower());
        }

        /// <summary>
        /// The delimited payload: a PARENT record "&lt;payEvntId&gt;.0", then one CHILD record
        /// "&lt;payEvntId&gt;.&lt;empId&gt;" per employee. A missing header throws on SbrDocumentId.
        /// </summary>
        public string GetPayEvnt003BySbrHeaderId(int sbrHeaderId, bool isUpdate)
        {
            string payEvntXbrlFrag;
            List<string> payEvntEmpFrag;
            List<int> empIds;
            SbrHeader sbrHeader;
            // The header read and the pay event read share one using block, so both controllers
            // are disposed before the payload is built.
            using (var sbrController = new WeSbrController(_ctx))
            {
                sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
                // The context exposed by the SBR controller is the same _ctx this class holds.
                var payEvnt0003Controller = new WePayEvnt0003Controller(sbrController.fenteVikDbContext);
                try
                {
                    // Fills the employer fragment, the employee fragments and the employee ids.
                    // BuildPayload reads the two lists by the same index, so empIds needs at least
                    // as many entries as there are fragments, in the same order.
                    payEvnt0003Controller.ReadPayEvntFromPayEventId(sbrHeader.SbrDocumentId, isUpdate, out payEvntXbrlFrag, out payEvntEmpFrag, out empIds);
                }
                finally
                {
                    // Disposed in finally, so its session closes even if the read throws.
                    payEvnt0003Controller.Dispose();
                }
            }
            // Runs after the sessions are closed, because it needs only the values already read.
            return BuildPayload(sbrHeader.SbrDocumentId, payEvntXbrlFrag, payEvntEmpFrag, empIds);
        }

        /// <summary>
        /// With document id 42 and employee ids 7 and 9, the result is a PARENT delimiter 42.0
        /// followed by the employer fragment, then CHILD delimiters 42.7 and 42.9, each with
        /// RelatedDocumentID 42.0 and followed by its own fragment.
        /// </summary>
        protected static string BuildPayload(int sbrDocumentId, string payEvntXbrlFrag, List<string> payEvntEmpFrag, List<int> empIds)
        {
            string payEvntId = sbrDocumentId.ToString();
            StringBuilder fullXmlFrags = new StringBuilder();
            fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}", "<Record_Delimiter DocumentID=\"", payEvntId, 0, "\" DocumentType=\"PARENT\" DocumentName=\"PAYEVNT\" RelatedDocumentID=\"\"/>", payEvntXbrlFrag);
            for (int i = 0; i < payEvntEmpFrag.Count; i++)
            {
                fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}.{5}{6}{7}", "<Record_Delimiter DocumentID=\"", payEvntId, empIds[i].ToString(), "\" DocumentType=\"CHILD\" DocumentName=\"PAYEVNTEMP\" RelatedDocumentID=\"", payEvntId, 0, "\"/>", payEvntEmpFrag[i]);
            }
            // Only CRLF pairs are removed, which puts the payload on one line; a lone LF or CR
            // stays.
            return fullXmlFrags.ToString().Replace("\r\n", "");
        }

        /// <summary>
        /// Logs a failed attempt as a connection row; the header status is not changed. An unknown
        /// header id is ignored.
        /// </summary>
        public void SaveExceptionToSbrHeader(int sbrHeaderId, string shortError, string detailedError, string payload)
        {
            using (var sbrController = new WeSbrController(_ctx))
            {
                SbrHeader sbrheader = sbrController.GetSbrHeaderById(sbrHeaderId);
                if (sbrheader != null)
                {
                    // A null error text throws inside ToTitleCase before anything is saved.
                    sbrheader.DetailedResponse = ToTitleCase(detailedError);
                    sbrheader.Response = ToTitleCase(shortError);
                    // ConnectionStatus is not set here, unlike in SaveResponseToSbrHeader.
                    SbrConnection sbrconnection = new SbrConnection()
                    {
                        SbrHeaderId = sbrHeaderId,
                        Response = sbrheader.Response,
                        DetailedResponse = sbrheader.DetailedResponse,
                        ConnectionTime = DateTime.Now,
                        XbrlRequest = payload
                    };
                    // The changed header and the new connection row go to PostSbrConnection in the
                    // same call.
                    sbrController.PostSbrConnection(sbrheader, sbrconnection);
                }
            }
        }

        /// <summary>
        /// Sets the header status from the message status and logs the response XML as a
        /// connection row.
        /// </summary>
        public void SaveResponseToSbrHeader(int sbrHeaderId, payrollReportingResponse response, string payload)
        {
            using (var sbrController = new WeSbrController(_ctx))
            {
                SbrHeader sbrheader = sbrController.GetSbrHeaderById(sbrHeaderId);
                if (sbrheader != null)
                {
                    SbrEnums.SbrHeaderStatus status = MapSuperChoiceStatusToSbrHeaderStatus(response.messageStatus);
                    // Response and DetailedResponse both get the title-cased status name, so
                    // OUTBOUND_MESSAGE_END becomes Outbound Message End.
                    sbrheader.DetailedResponse = ToTitleCase(response.messageStatus.ToString());
                    sbrheader.Response = ToTitleCase(response.messageStatus.ToString());
                    // The header stores the enum's integer value, and the connection row copies
                    // the same number.
                    sbrheader.Status = (int)status;

                    // Registers the tns prefix for the response namespace, so the stored XML uses
                    // that prefix instead of a generated one.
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
        /// Saves employer (or parent) errors on the pay event and each employee's errors on its
        /// pay event employee row ("&lt;payEvntId&gt;.&lt;empId&gt;").
        /// </summary>
        public void SaveResponseToPayEvent(int sbrHeaderId, payrollReportingResponse response)
        {
            SbrHeader sbrHeader;
            // This session closes right after the header read; the later saves open their own
            // controllers.
            using (var sbrController = new WeSbrController(_ctx))
                sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            if (sbrHeader == null)
            {
                // A missing header throws here, while the two header-saving methods ignore it.
                throw new ArgumentException("The pay event was not found.");
            }
            int payEventId = sbrHeader.SbrDocumentId;
            // msg collects lines joined by CRLF, and only lines after the first get a separator.
            string msg = "";
            // The general payrollReportingErrors list is used for the parent only when the
            // employer or its error list is null.
            if (response.employer != null && response.employer.payrollReportingEmployerErrors != null)
            {
                // Entries with a null or empty errorCode are skipped, even when they carry
                // descriptions.
                var employerErrors = response.employer.payrollReportingEmployerErrors.Where(e => e.errorCode != null && e.errorCode != "");
                foreach (var error in employerErrors)
                {
                    if (!string.IsNullOrEmpty(msg))
                        msg += "\r\n";
                    msg += ParseErrorDescription(error.detailedDescription, error.shortDescription, error.errorCode);
                }
                // Nothing is saved when every entry was filtered out or produced empty text.
                if (!string.IsNullOrEmpty(msg))
                    SavePayEvntMessage(payEventId, msg);
            }
            else if (response.payrollReportingErrors != null)
            {
                // An entry with no documentID, or with the id <payEventId>.0 (for example 42.0),
                // belongs to the parent record.
                var payrollReportingErrors = response.payrollReportingErrors.Where(e => e.documentID == null || e.documentID == payEventId.ToString() + ".0"); //parent
                foreach (var payrollReportingError in payrollReportingErrors)
                {
                    foreach (var error in payrollReportingError.errors)
                    {
                        if (!string.IsNullOrEmpty(msg))
                            msg += "\r\n";
                        msg += ParseSuperChoiceErrorMessage(error);
                    }
                }
                if (!string.IsNullOrEmpty(msg))
                    SavePayEvntMessage(payEventId, msg);
            }
            // The employee errors are handled apart from the parent branch above, and the general
            // list is again used only when there is no employees list.
            if (response.employees != null)
            {
                var employees = response.employees.Where(e => e.payrollReportingEmployeeErrors != null && !string.IsNullOrEmpty(e.documentID));
                foreach (var employee in employees)
                {
                    msg = "";
                    // The employee id is the text after the first dot, so 42.7 gives 7. With no
                    // dot, IndexOf returns -1 and the whole id is kept, and a non-numeric
                    // remainder makes Convert.ToInt32 throw.
                    var empId = employee.documentID.Substring(employee.documentID.IndexOf('.') + 1);
                    foreach (var empError in employee.payrollReportingEmployeeErrors)
                    {
                        if (!string.IsNullOrEmpty(msg))
                            msg += "\r\n";
                        msg += ParseErrorDescription(empError.detailedDescription, empError.shortDescription, empError.errorCode);
                    }
                    // Unlike the fallback branch below, this saves msg even when it is empty.
                    SavePayEvntEmpMessage(Convert.ToInt32(empId), msg);
                }
            }
            else if (response.payrollReportingErrors != null)
            {
                // Each entry with a documentID other than the parent's counts as a child. Sorting
                // by string gives a fixed save order, so 42.10 comes before 42.9.
                var payrollReportingErrors = response.payrollReportingErrors.Where(e => !string.IsNullOrEmpty(e.documentID) && e.documentID != payEventId.ToString() + ".0")   //child
                    .OrderBy(e => e.documentID);
                foreach (var payrollReportingError in payrollReportingErrors)
                {
                    var empId = payrollReportingError.documentID.Substring(payrollReportingError.documentID.IndexOf('.') + 1);
                    msg = "";
                    foreach (var error in payrollReportingError.errors)
                    {
                        if (!string.IsNullOrEmpty(msg))
                            msg += "\r\n";
                        msg += ParseSuperChoiceErrorMessage(error);
                    }
                    if (!string.IsNullOrEmpty(msg))
                        SavePayEvntEmpMessage(Convert.ToInt32(empId), msg);
                }
            }
        }

        /// <summary>
        /// Virtual, like SavePayEvntEmpMessage, so a derived class can replace the database write;
        /// this base version opens and disposes one controller per message.
        /// </summary>
        protected virtual void SavePayEvntMessage(int payEvntId, string msg)
        {
            var payEvnt0003Controller = new WePayEvnt0003Controller(_ctx);
            try
            {
                payEvnt0003Controller.SaveWePayEvnt0003Message(payEvntId, msg);
            }
            finally
            {
                payEvnt0003Controller.Dispose();
            }
        }

        protected virtual void SavePayEvntEmpMessage(int payEvntEmpId, string msg)
        {
            var payEvnt0003EmpController = new WePayEvnt0003EmpController(_ctx);
            try
            {
                payEvnt0003EmpController.SaveWePayEvntEmp0003Message(payEvntEmpId, msg);
            }
            finally
            {
                payEvnt0003EmpController.Dispose();
            }
        }

        /// <summary>
        /// The detailed description first, then the short one, then the bare code.
        /// </summary>
        private string ParseErrorDescription(string detailedDescription, string shortDescription, string errorCode)
        {
            // Each candidate goes through the message cleaner below, and the result is an empty
            // string when all three are null or empty.
            if (!string.IsNullOrEmpty(detailedDescription))
                return ParseSuperChoiceErrorMessage(detailedDescription);
            if (!string.IsNullOrEmpty(shortDescription))
                return ParseSuperChoiceErrorMessage(shortDescription);
            if (!string.IsNullOrEmpty(errorCode))
                return ParseSuperChoiceErrorMessage(errorCode);
            return "";
        }

        /// <summary>
        /// Cleans up service messages for display: a "cvc-" schema message keeps the text after
        /// its first colon; the q1: prefix, #AnonType_ marker and XML entities are undone.
        /// </summary>
        public string ParseSuperChoiceErrorMessage(string errorMsg)
        {
            try
            {
                // Only messages that start with cvc- are cut, so "cvc-x: The value" keeps " The
                // value" and Trim then removes the space. With no colon, IndexOf gives -1 and the
                // whole message stays.
                string msg = errorMsg.StartsWith("cvc-") ? errorMsg.Substring(errorMsg.IndexOf(':') + 1) : errorMsg;
                // The replacements run in this order, so &amp;lt; first becomes &lt; and then <.
                return msg.Trim().Replace("q1:", "").Replace("&quot;", "\"").Replace("&amp;", "&").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&apos;", "'").Replace("#AnonType_", "");
            }
            catch
            {
                // Any exception returns the input unchanged; a null errorMsg fails on StartsWith
                // and comes back as null.
                return errorMsg;
            }
        }
    }
}
