/*
 * Describes one income stream of an employee, linked by Stp2PayEvntEmpID. It has a three-character
 * type code, a two-character country code and eight amount fields, each a nullable decimal.
 */
using System;
using System.Web;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels
{
    public class PayEvnt0004EmpIncomeStreamView
    {
        [DataMember, Required]
        public virtual int idPayEvnt0004EmpIncomeStream { get; set; }
        [DataMember, Required]
        public virtual int Stp2PayEvntEmpID { get; set; }
        /// <summary>
        /// Both codes accept null or empty text. When present, they may not contain quotes and are
        /// capped at 3 and 2 characters.
        /// </summary>
        [RegularExpression(@"([^'\""])*"), StringLength(3)]
        [DataMember]
        public virtual string IncomeStreamTypeCode { get; set; }
        [RegularExpression(@"([^'\""])*"), StringLength(2)]
        [DataMember]
        public virtual string CountryCode { get; set; }
        /// <summary>
        /// Required fails on a null amount, so a stream with nothing in a category must carry 0
        /// rather than null.
        /// </summary>
        [DataMember, Required]
        public virtual Nullable<decimal> PaygwAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> ForeignTaxPaidAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> ExemptForeignIncomeAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> GrossAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> OvertimeAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> BonusesAndCommissionsAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> DirectorsFeesAmount { get; set; }  // 9(15).99-
        [DataMember, Required]
        public virtual Nullable<decimal> CdepAmount { get; set; }  // 9(15).99-


        public PayEvnt0004EmpIncomeStreamView()
        {
            
        }

    }
}
