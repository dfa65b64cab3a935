/*
 * Records one paid leave payment under an income stream. It holds a one-character type code,
 * validated to exclude quotes, and the amount, which is a plain decimal and so defaults to 0.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpPaidLeaveView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpPaidLeave { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpIncomeStreamID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string PaidLeaveTypeCode { get; set; }
        [DataMember, Required]
        public virtual decimal PaidLeavePaymentAmount { get; set; }


        public PayEvnt0004EmpPaidLeaveView()
        {
            
        }
    }
}
