/*
 * Records one lump sum payment under an income stream, with a one-character type code, LumpSumFY
 * and the amount.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpLumpSumPaymentView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpLumpSumPayment { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpIncomeStreamID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string LumpSumTypeCode { get; set; }
        /// <summary>
        /// Required fails when LumpSumFY is null. The non-nullable amount below always passes it,
        /// with 0 when unset.
        /// </summary>
        [DataMember, Required]
        public virtual Nullable<int> LumpSumFY { get; set; }  // 9(4)
        [DataMember, Required]
        public virtual decimal LumpSumPaymentAmount { get; set; }  // 9(15).99-


        public PayEvnt0004EmpLumpSumPaymentView()
        {
            
        }

    }
}
