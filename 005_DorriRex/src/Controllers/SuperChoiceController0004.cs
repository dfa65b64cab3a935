/*
 * Turns a 0004 pay event into the delimited record text sent to SuperChoice, and writes the
 * service's error replies back onto the 0004 pay event and employee rows. Every public method
 * starts from an SbrHeader id, looks the header up through an SbrController on this controller's
 * MeridianDbContext, and uses the header's SbrDocumentId as the pay event id. The outbound payload
 * labels records "<id>.0" for the pay event and "<id>.<empId>" for employees.
 * SaveResponseToPayEvent reads those same document ids back: employer or parent errors go to the
 * pay event row and per-employee errors go to employee rows.
 */
using WebApiViewModels.SuperChoice;
using System;
using System.Collections.Generic;
using System.Text;
using WebApiViewModels.PayrollViewModels;
using System.Linq;

namespace DorriRex.Controllers
{
    /// <summary>
    /// The 0004 twin of SuperChoiceController: builds the delimited payload from a 0004 pay event
    /// and writes clearing-house messages onto the 0004 pay event rows. Header saves, error text
    /// parsing and title casing are the 0003 controller's own.
    /// </summary>
    public class SuperChoiceController0004 : SuperChoiceController
    {
        /// <summary>
        /// The same context is also handed to the base constructor; it is kept here so that every
        /// helper controller created per call shares it.
        /// </summary>
        private MeridianDbContext _ctx;

        public SuperChoiceController0004(MeridianDbContext dbContext) : base(dbContext)
        {
            _ctx = dbContext;
        }

        /// <summary>
        /// Same record layout as GetPayEvnt003BySbrHeaderId: a PARENT record "<payEvntId>.0", then
        /// one CHILD record "<payEvntId>.<empId>" per employee fragment.
        /// </summary>
        public string GetPayEvnt0004BySbrHeaderId(int sbrHeaderId, bool isUpdate)
        {
            // These are the out targets of ReadPayEvntFromPayEventId; payEvntEmpFrag and empIds
            // are used as parallel lists, so the i-th fragment pairs with the i-th employee id.
            string payEvntXbrlFrag = "";
            List<string> payEvntEmpFrag = new List<string>();
            List<int> empIds = new List<int>();

            using SbrController sbrController = new SbrController(_ctx);
            // If GetSbrHeaderById returns null, the SbrDocumentId read below throws
            // NullReferenceException; it does not raise the ArgumentException that the save
            // methods raise.
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            // The second controller is built on sbrController's context and disposed before the
            // payload is assembled, because only the out values are needed afterwards.
            using (PayEvnt0004Controller payEvnt0004Controller = new PayEvnt0004Controller(sbrController.MeridianDbContext))
            {
                payEvnt0004Controller.ReadPayEvntFromPayEventId(sbrHeader.SbrDocumentId, isUpdate, out payEvntXbrlFrag, out payEvntEmpFrag, out empIds);
            }

            string payEvntId = sbrHeader.SbrDocumentId.ToString();
            StringBuilder fullXmlFrags = new StringBuilder();
            // Example: SbrDocumentId 57 gives DocumentID="57.0" as the PARENT record, followed
            // directly by the pay event XBRL fragment.
            fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}", "<Record_Delimiter DocumentID=\"", payEvntId, 0, "\" DocumentType=\"PARENT\" DocumentName=\"PAYEVNT\" RelatedDocumentID=\"\"/>", payEvntXbrlFrag);
            for (int i = 0; i < payEvntEmpFrag.Count; i++)
            {
                // Example: employee id 12 of pay event 57 gives DocumentID="57.12" with
                // RelatedDocumentID="57.0". If empIds is shorter than payEvntEmpFrag, the indexing
                // throws.
                fullXmlFrags.AppendFormat("{0}{1}.{2}{3}{4}.{5}{6}{7}", "<Record_Delimiter DocumentID=\"", payEvntId, empIds[i].ToString(), "\" DocumentType=\"CHILD\" DocumentName=\"PAYEVNTEMP\" RelatedDocumentID=\"", payEvntId, 0, "\"/>", payEvntEmpFrag[i]);
            }
            // CRLF pairs are stripped from the whole text, fragments included; a lone "\n" is left
            // as it is.
            return fullXmlFrags.ToString().Replace("\r\n", "");
        }

        /// <summary>
        /// This method is declared with new, not override, so a call through a
        /// SuperChoiceController reference runs the base version instead.
        /// </summary>
        public new void SavePayEvntExportMsgToPayEvent(int sbrHeaderId, string msg)
        {
            using PayEvnt0004Controller payEvnt0004Controller = new PayEvnt0004Controller(_ctx);
            using SbrController sbrController = new SbrController(_ctx);
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }
            payEvnt0004Controller.SavePayEvnt0004Message(sbrHeader.SbrDocumentId, msg);
        }

        /// <summary>
        /// Same rules as SuperChoiceController.SaveResponseToPayEvent, saved on the 0004 rows.
        /// </summary>
        public new void SaveResponseToPayEvent(int sbrHeaderId, payrollReportingResponse response)
        {
            using PayEvnt0004Controller payEvnt0004Controller = new PayEvnt0004Controller(_ctx);
            using SbrController sbrController = new SbrController(_ctx);
            SbrHeader sbrHeader = sbrController.GetSbrHeaderById(sbrHeaderId);
            string msg = "";
            if (sbrHeader == null)
            {
                throw new ArgumentException("The pay event was not found.");
            }
            int payEventId = sbrHeader.SbrDocumentId;
            // Employer errors take precedence: when the employer block carries an error list,
            // payrollReportingErrors is not read for the pay event message.
            if (response.employer != null && response.employer.payrollReportingEmployerErrors != null)
            {
                // Details with a null or empty errorCode are dropped before joining; for example,
                // codes "E1" and "" produce one line.
                msg = JoinErrors(response.employer.payrollReportingEmployerErrors.Where(e => e.errorCode != null && e.errorCode != ""));
                // When every detail was filtered out, nothing is saved for the pay event.
                if (!string.IsNullOrEmpty(msg))
                {
                    payEvnt0004Controller.SavePayEvnt0004Message(payEventId, msg);
                }
            }
            else if (response.payrollReportingErrors != null)
            {
                // Parent errors are those with no documentID, or with "<payEventId>.0", e.g.
                // "57.0".
                var payrollReportingErrors = response.payrollReportingErrors.Where(e => e.documentID == null || e.documentID == payEventId.ToString() + ".0"); //parent
                // Each error string goes through ParseSuperChoiceErrorMessage and the results are
                // joined with CRLF. A matching entry whose errors array is null makes SelectMany
                // throw.
                msg = string.Join("\r\n", payrollReportingErrors.SelectMany(e => e.errors).Select(ParseSuperChoiceErrorMessage));
                if (!string.IsNullOrEmpty(msg))
                {
                    payEvnt0004Controller.SavePayEvnt0004Message(payEventId, msg);
                }
            }
            // Employee errors are handled apart from the parent branch above. When the employees
            // block is present, payrollReportingErrors is not read for employees.
            if (response.employees != null)
            {
                var employees = response.employees.Where(e => e.payrollReportingEmployeeErrors != null && !string.IsNullOrEmpty(e.documentID));
                foreach (var employee in employees)
                {
                    // This takes the text after the first '.', so "57.12" gives "12". An id with
                    // no dot gives IndexOf -1 + 1 = 0, which yields the whole string, and
                    // Convert.ToInt32 then throws on any non-numeric rest.
                    var empId = employee.documentID.Substring(employee.documentID.IndexOf('.') + 1);
                    // Unlike the employer branch, the joined text is saved even when it is empty.
                    payEvnt0004Controller.SavePayEvntEmp0004Message(Convert.ToInt32(empId), JoinErrors(employee.payrollReportingEmployeeErrors));
                }
            }
            else if (response.payrollReportingErrors != null)
            {
                // Child errors are those with a non-empty documentID other than the parent's. The
                // order is by string, so "57.10" comes before "57.9".
                var payrollReportingErrors = response.payrollReportingErrors.Where(e => !string.IsNullOrEmpty(e.documentID) && e.documentID != payEventId.ToString() + ".0")   //child
                    .OrderBy(e => e.documentID);
                foreach (var payrollReportingError in payrollReportingErrors)
                {
                    var empId = payrollReportingError.documentID.Substring(payrollReportingError.documentID.IndexOf('.') + 1);
                    msg = string.Join("\r\n", payrollReportingError.errors.Select(ParseSuperChoiceErrorMessage));
                    if (!string.IsNullOrEmpty(msg))
                    {
                        payEvnt0004Controller.SavePayEvntEmp0004Message(Convert.ToInt32(empId), msg);
                    }
                }
            }
        }

        /// <summary>
        /// The detailed description first, then the short one, then the code; errors are joined by
        /// line breaks as in SuperChoiceController.
        /// </summary>
        private string JoinErrors(IEnumerable<payrollReportingErrorDetail> errors)
        {
            // A CRLF is added before each detail once msg is non-empty, even for a detail with no
            // text. So details A, (none), B give "A\r\n\r\nB", while a leading detail with no text
            // adds nothing.
            string msg = "";
            foreach (var error in errors)
            {
                if (!string.IsNullOrEmpty(msg))
                {
                    msg += "\r\n";
                }
                if (!string.IsNullOrEmpty(error.detailedDescription))
                    msg += ParseSuperChoiceErrorMessage(error.detailedDescription);
                else if (!string.IsNullOrEmpty(error.shortDescription))
                    msg += ParseSuperChoiceErrorMessage(error.shortDescription);
                else if (!string.IsNullOrEmpty(error.errorCode))
                    msg += ParseSuperChoiceErrorMessage(error.errorCode);
            }
            // An empty sequence gives "".
            return msg;
        }
    }
}
