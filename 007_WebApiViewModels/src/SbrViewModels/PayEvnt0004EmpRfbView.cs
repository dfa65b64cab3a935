/*
 * Holds one Rfb amount for an employee, linked by Stp2PayEvntEmpID to the employee record rather
 * than an income stream. Its one-character exemption status code may not contain quotes.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpRfbView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpRfb { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpID { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(1)]
        [DataMember]
        public virtual string RfbExemptionStatusCode { get; set; }
        [DataMember, Required]
        public virtual decimal PayeeRfbAmount { get; set; }


        public PayEvnt0004EmpRfbView()
        {
            
        }

    }
}
