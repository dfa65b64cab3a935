/*
 * Holds one superannuation entitlement amount for an employee, linked by Stp2PayEvntEmpID rather
 * than an income stream. Its one-character type code passes both StringLength and the quote check
 * when null.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpSuperEntitlementYtdView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpSuperEntitlementYtd { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string SuperEntitlementTypeCode { get; set; }
        [DataMember, Required]
        public virtual decimal SuperEntitlementAmount { get; set; }


        public PayEvnt0004EmpSuperEntitlementYtdView()
        {
            
        }

    }
}
