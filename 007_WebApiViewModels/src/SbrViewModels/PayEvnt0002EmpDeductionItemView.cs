/*
 * Holds one deduction line as a serializable record checked by data annotations: two int keys, a
 * quote-free type of at most 20 characters, and a required amount.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels  
{
    /// <summary>
    /// PayEvnt0002EmpDeductionItem view object used to communicate with web gateway
    /// </summary>
    public class PayEvnt0002EmpDeductionItemView
    {
        [DataMember]
        [Required]
        public virtual int idPayEvntEmpDeductionItem { get; set; }

        [DataMember]
        [Required]
        public virtual int PayEvntEmpID { get; set; }

        /// <summary>
        /// The pattern must match the whole string, so "it's" fails on its apostrophe.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(20)]
        [DataMember]
        public virtual string DeductionType { get; set; }

        [DataMember]
        [Required]
        public virtual System.Nullable<decimal> PayeeDeductionAmount { get; set; }
    }
}
