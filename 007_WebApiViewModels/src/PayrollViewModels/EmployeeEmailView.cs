/*
 * Describes one email address of an employee. Data-annotation rules reject quote characters and
 * limit lengths, and nullable flags mark use as default, for payslips and for payment summaries.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class EmployeeEmailView
    {
        public virtual Int32 idEmployeeEmail { get; set; }

        /// <summary>
        /// The pattern must match the whole value, so one ' or " anywhere fails, while null or
        /// empty passes. A 21-character code gives "EmpCode Max length 20".
        /// </summary>
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}")]
        [DataMember]
        public virtual string EmpCode { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(100, ErrorMessage = "{0} Max length {1}")]
        [DataMember]
        [Required]
        public virtual string EmailAddress { get; set; }

        [DataMember]
        public virtual bool? UseAsDefault { get; set; }

        [DataMember]
        public virtual bool? UseForPayslips { get; set; }

        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(60, ErrorMessage = "{0} Max length {1}")]
        [DataMember]
        public virtual string ZIPPassword { get; set; }

        [DataMember]
        public virtual bool? UseForPaymentSummaries { get; set; }

        [DataMember]
        public virtual string EmailType { get; set; }
    }
}
