/*
 * Holds one rate for an employee under a rate code. The code fields are length-capped and may not
 * contain quote characters.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;
    using System.ComponentModel.DataAnnotations;

    public class EmployeeAddRateView
    {
        public virtual int idEmployeeAddRate { get; set; }
        /// <summary>
        /// In the message, {0} becomes the field name and {1} the maximum length, for example
        /// "EmpCode Max length 20."
        /// </summary>
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string EmpCode { get; set; }
        [RegularExpression("([^'\"])*", ErrorMessage = "{0} is invalid.")]
        [StringLength(10, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string RateCode { get; set; }
        [DataMember]
        public virtual Nullable<double> Rate { get; set; }
    }
}
