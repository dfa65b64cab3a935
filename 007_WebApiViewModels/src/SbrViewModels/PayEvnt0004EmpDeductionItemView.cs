/*
 * Holds one deduction for an employee, linked by Stp2PayEvntEmpID to the employee record rather
 * than to an income stream.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpDeductionItemView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpDeductionItem { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string DeductionType { get; set; }
        /// <summary>
        /// Required never fails on a non-nullable decimal, so an unset amount is 0 and still
        /// validates.
        /// </summary>
        [DataMember, Required]
        public virtual decimal PayeeDeductionAmount { get; set; }


        public PayEvnt0004EmpDeductionItemView()
        {
            
        }

    }
}
