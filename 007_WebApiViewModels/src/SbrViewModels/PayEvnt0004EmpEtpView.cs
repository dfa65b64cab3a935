/*
 * Carries one Etp payment record for an income stream: a one-character code, the payment date and
 * three amounts, linked by Stp2PayEvntEmpIncomeStreamID.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpEtpView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpEtp { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpIncomeStreamID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string EtpCode { get; set; }
        /// <summary>
        /// Unlike the required ints, these nullable members do fail Required validation when null,
        /// so the date and all three amounts must be supplied.
        /// </summary>
        [DataMember, Required]
        public virtual Nullable<DateTime> PayeeEtpPaymentDate { get; set; }
        [DataMember, Required]
        public virtual Nullable<decimal> PayeeTerminationPaymentTaxFreeComponent { get; set; }
        [DataMember, Required]
        public virtual Nullable<decimal> PayeeTerminationPaymentTaxableComponent { get; set; }
        [DataMember, Required]
        public virtual Nullable<decimal> PayeeTotalEtpPaygwAmount { get; set; }


        public PayEvnt0004EmpEtpView()
        {
            
        }

    }
}
