/*
 * XML-serialisable shapes of the SuperChoice STP response: an enum of processing states, plus a
 * response holding employer error details, document-level error strings and per-employee error
 * details. Every type sits in the stpResponse namespace, so XmlSerializer matches elements only in
 * that namespace. Error details carry a code, a short description and a detailed description,
 * while document errors are plain strings.
 */
using System;
using System.Xml.Serialization;

namespace WebApiViewModels.SuperChoice {
    /// <summary>
    /// Processing state of a payroll report at the SuperChoice STP service.
    /// </summary>
    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    public enum messageStatus {
        /// <summary>
        /// XmlSerializer reads and writes these states by member name, so renaming a member stops
        /// it matching the service's text.
        /// </summary>
        OUTBOUND_MESSAGE_NEW,
        OUTBOUND_MESSAGE_START,
        OUTBOUND_MESSAGE_END,
        OUTBOUND_MESSAGE_WARNING,
        OUTBOUND_MESSAGE_FAILED,
        TESTING_OUTBOUND_MESSAGE_NEW,
        TESTING_OUTBOUND_MESSAGE_START,
        TESTING_OUTBOUND_MESSAGE_END,
        TESTING_OUTBOUND_MESSAGE_WARNING,
        TESTING_OUTBOUND_MESSAGE_FAILED,
        INBOUND_MESSAGE_START,
        INBOUND_MESSAGE_END,
        EXPORTED_FOR_SUBMISSION,
    }

    /// <summary>
    /// The SuperChoice STP service's answer to a payroll report (submit, update or result query):
    /// its status and the errors for the employer, the documents and each employee. Document ids
    /// are "&lt;payEvntId&gt;.0" for the pay event and "&lt;payEvntId&gt;.&lt;payEvntEmpId&gt;" for an employee.
    /// </summary>
    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    [XmlRoot("payrollReportingResponse", Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse", IsNullable=false)]
    public class payrollReportingResponse {
        /// <summary>
        /// This is not nullable, so an absent element leaves the enum's default,
        /// OUTBOUND_MESSAGE_NEW.
        /// </summary>
        public messageStatus messageStatus { get; set; }

        public payrollReportingResponseEmployer employer { get; set; }

        /// <summary>
        /// The wrapper element holds repeated payrollReportingError items; IsNullable=false means
        /// no nil items are written. When the wrapper is absent, the array stays null, which
        /// SaveResponseToPayEvent tests for.
        /// </summary>
        [XmlArrayItem("payrollReportingError", IsNullable=false)]
        public payrollReportingError[] payrollReportingErrors { get; set; }

        [XmlArrayItem("employee", IsNullable=false)]
        public payrollReportingResponseEmployee[] employees { get; set; }
    }

    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    public class payrollReportingResponseEmployer {
        [XmlArrayItem("payrollReportingEmployerError", IsNullable=false)]
        public payrollReportingErrorDetail[] payrollReportingEmployerErrors { get; set; }
    }

    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    public class payrollReportingResponseEmployee {
        public string documentID { get; set; }

        [XmlArrayItem("payrollReportingEmployeeError", IsNullable=false)]
        public payrollReportingErrorDetail[] payrollReportingEmployeeErrors { get; set; }
    }

    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    public class payrollReportingError {
        public string documentID { get; set; }

        /// <summary>
        /// These are plain strings; each one is passed through ParseSuperChoiceErrorMessage when
        /// saved.
        /// </summary>
        [XmlArrayItem("error", IsNullable=false)]
        public string[] errors { get; set; }
    }

    [Serializable]
    [XmlType(Namespace="http://stp.superchoice.com.au/integration/v1/stpResponse")]
    public class payrollReportingErrorDetail {
        /// <summary>
        /// Any of the three may be absent; JoinErrors falls back from detailedDescription to
        /// shortDescription to errorCode.
        /// </summary>
        public string errorCode { get; set; }
        public string shortDescription { get; set; }
        public string detailedDescription { get; set; }
    }
}
