/*
 * Holds one payee's details for a pay event as a flat, serializable record checked by data
 * annotations: keys, identifiers, name, birth date parts, address, contact, employment dates and
 * codes, period dates and a final-event flag. Every patterned string rejects a single or double
 * quote anywhere, because the whole value must match. Null or empty strings pass both the pattern
 * check and the length cap. The attributes check nothing by themselves; a validator has to run
 * them.
 */
using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.SbrViewModels  
{
    /// <summary>
    /// Employee view object used to communicate with web gateway
    /// </summary>
    public class PayEvnt0004EmpView
    {
        [DataMember]
        [Required]
        public virtual int idPayEvnt0004Emp { get; set; }

        [DataMember]
        [Required]
        public virtual int Stp2PayEvntID { get; set; }

        [DataMember]
        [Required]
        public virtual int EmployeeID { get; set; }

        /// <summary>
        /// The only format check is the 11-character cap, so a value with spaces such as 123 456
        /// 789 (11 characters) fits.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(11)]
        [DataMember]
        public virtual string PayeeTFN { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(11)]
        [DataMember]
        public virtual string ContractorABN { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayeePayrollID { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayeePreviousPayrollID { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string PayeeFamilyName { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string PayeeFirstName { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(40)]
        [DataMember]
        public virtual string PayeeOtherName { get; set; }

        /// <summary>
        /// Day, month and year are separate ints with no range attributes, so 31 with month 2, or
        /// 0, passes here. An unset part stays 0.
        /// </summary>
        [DataMember]
        public virtual int PayeeDayofBirth { get; set; }

        [DataMember]
        public virtual int PayeeMonthofBirth { get; set; }

        [DataMember]
        public virtual int PayeeYearofBirth { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(38)]
        [DataMember]
        public virtual string PayeeAddressLine1 { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(38)]
        [DataMember]
        public virtual string PayeeAddressLine2 { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(46)]
        [DataMember]
        public virtual string PayeeSuburbOrTown { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(3)]
        [DataMember]
        public virtual string PayeeStateOrTerritory { get; set; }

        /// <summary>
        /// The cap is four characters, and there is no digit check, so letters pass if they contain
        /// no quote.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(4)]
        [DataMember]
        public virtual string PayeePostcode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(2)]
        [DataMember]
        public virtual string PayeeCountryCode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(200)]
        [DataMember]
        public virtual string PayeeEmailAddress { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(15)]
        [DataMember]
        public virtual string PayeePhoneNumber { get; set; }

        /// <summary>
        /// This date is nullable and Required, so a missing commencement date fails validation,
        /// while PayeeCessationDate may stay null.
        /// </summary>
        [DataMember]
        [Required]
        public virtual System.Nullable<DateTime> PayeeCommencementDate { get; set; }

        /// <summary>
        /// Left null while the payee is still employed.
        /// </summary>
        [DataMember]
        public virtual System.Nullable<DateTime> PayeeCessationDate { get; set; }

        /// <summary>
        /// Each of these one-character codes accepts any single non-quote character or an empty
        /// value. The set of allowed codes is not checked here.
        /// </summary>
        [RegularExpression(@"([^'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string EmploymentBasisCode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string CessationTypeCode { get; set; }

        [RegularExpression(@"([^'""])*")]
        [StringLength(1)]
        [DataMember]
        public virtual string TaxTreatmentCode { get; set; }

        /// <summary>
        /// Left null when the payee claims no tax offset.
        /// </summary>
        [DataMember]
        public virtual System.Nullable<decimal> TaxOffsetAmount { get; set; }

        /// <summary>
        /// These dates are non-nullable, so an unset value is 0001-01-01 and satisfies Required.
        /// Nothing here checks that PeriodEndDate falls on or after PeriodStartDate.
        /// </summary>
        [DataMember]
        [Required]
        public virtual DateTime PeriodStartDate { get; set; }

        [DataMember]
        [Required]
        public virtual DateTime PeriodEndDate { get; set; }

        [DataMember]
        [Required]
        public virtual bool FinalEventIndicator { get; set; }

        /// <summary>
        /// This field has no validation attributes, so any text, including quotes, is accepted.
        /// </summary>
        [DataMember]
        public virtual string ErrorMessage { get; set; }
    }
}
