/*
 * Describes one allowance paid within an employee income stream. It is linked to that stream by
 * Stp2PayEvntEmpIncomeStreamID and checked by data-annotation validators.
 */
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using WebApiViewModels.Utils;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpAllowanceItemView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpAllowanceItem { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpIncomeStreamID { get; set; }
        /// <summary>
        /// The pattern rejects text that contains a single or double quote. Null or empty text
        /// passes both this check and StringLength, which caps the code at 5 characters.
        /// </summary>
        [RegularExpression(@"([^'\""])*"), StringLength(5)]
        [DataMember]
        public virtual string AllowanceTypeCode { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(40)]
        [DataMember]
        public virtual string OtherAllowanceTypeDescription { get; set; }
        [DataMember, Required]
        public virtual decimal PayeeAllowanceAmount { get; set; }


        public PayEvnt0004EmpAllowanceItemView()
        {
            
        }

    }
}
