/*
 * Records one salary sacrifice amount under an income stream, keyed by
 * Stp2PayEvntEmpIncomeStreamID, with a one-character type code. The amount is non-nullable, so
 * Required never rejects it and an unset value is 0.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpSalarySacrificeView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpSalarySacrifice { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpIncomeStreamID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string SalarySacrificeTypeCode { get; set; }
        [DataMember, Required]
        public virtual decimal SalarySacrificeAmount { get; set; }


        public PayEvnt0004EmpSalarySacrificeView()
        {
            
        }
    }
}
