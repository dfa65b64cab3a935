/*
 * Holds one EmpCode/AddDedCode pairing for an employee with its Value, Standard, cost account,
 * member number and LoadFromRegister flag. The string fields carry data-annotation checks.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;
    using System.ComponentModel.DataAnnotations;

    public class EmployeeAddDedView
    {
        public virtual int idEmployeeAddDed { get; set; }
        /// <summary>
        /// The pattern must match the whole string, so any single or double quote fails, as in
        /// O'Brien. Null or empty passes both this check and the length check. No ErrorMessage is
        /// set here, so the attribute's default message is used.
        /// </summary>
        [RegularExpression("([^'\"])*")]
        [StringLength(20, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string EmpCode { get; set; }
        [RegularExpression("([^'\"])*")]
        [StringLength(12, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string AddDedCode { get; set; }
        /// <summary>
        /// Nullable, so an unset flag stays distinct from false.
        /// </summary>
        [DataMember]
        public virtual Nullable<bool> LoadFromRegister { get; set; }
        [DataMember]
        public virtual Nullable<decimal> Value { get; set; }
        [DataMember]
        public virtual Nullable<decimal> Standard { get; set; }
        [RegularExpression("([^'\"])*")]
        [StringLength(120, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string CostAccount { get; set; }
        [RegularExpression("([^'\"])*")]
        [StringLength(30, ErrorMessage = "{0} Max length {1}.")]
        [DataMember]
        public virtual string MemberNumber { get; set; }
    }
}
