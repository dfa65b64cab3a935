/*
 * Holds one termination payment as a serializable record checked by data annotations: two int
 * keys, a one-character code, a required date and three required amounts. The code is the only
 * text field, so it alone carries the quote-free pattern and a length cap.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels  
{
    /// <summary>
    /// PayEvnt0002EmpEtp view object used to communicate with web gateway
    /// </summary>
    public class PayEvnt0002EmpEtpView
    {
        [DataMember]
        [Required]
        public virtual int idPayEvntEmpEtp { get; set; }

        [DataMember]
        [Required]
        public virtual int PayEvntEmpID { get; set; }

        /// <summary>
        /// The cap of 1 allows one non-quote character or an empty value, so "AB" fails the length
        /// check.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string EtpCode { get; set; }

        /// <summary>
        /// The date is nullable, so Required fails when no date is sent instead of taking a
        /// default.
        /// </summary>
        [DataMember]
        [Required]
        public virtual System.Nullable<DateTime> PayeeEtpPaymentDate { get; set; }

        [DataMember]
        [Required]
        public virtual System.Nullable<decimal> PayeeTerminationPaymentTaxFreeComponent { get; set; }

        [DataMember]
        [Required]
        public virtual System.Nullable<decimal> PayeeTerminationPaymentTaxableComponent { get; set; }

        [DataMember]
        [Required]
        public virtual System.Nullable<decimal> PayeeTotalEtpPaygwAmount { get; set; }
    }
}
