/*
 * Holds one allowance line as a serializable record checked by data annotations: two int keys, two
 * length-capped text fields that may not contain quotes, and a required amount.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels  
{
    /// <summary>
    /// PayEvnt0002EmpAllowanceItem view object used to communicate with web gateway
    /// </summary>
    public class PayEvnt0002EmpAllowanceItemView
    {
        [DataMember]
        [Required]
        public virtual int idPayEvntEmpAllowanceItem { get; set; }

        [DataMember]
        [Required]
        public virtual int PayEvntEmpID { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(15)]
        [DataMember]
        public virtual string AllowanceType { get; set; }

        /// <summary>
        /// Allows up to 40 characters. A null or empty value passes both the pattern check and the
        /// length check.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string OtherAllowanceType { get; set; }

        /// <summary>
        /// The amount is nullable, so Required rejects a missing amount, while zero still passes.
        /// </summary>
        [DataMember]
        [Required]
        public virtual System.Nullable<decimal> PayeeAllowanceAmount { get; set; }
    }
}
