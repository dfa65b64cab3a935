/*
 * Data contract for an employee onboarding record: personal details, contact and address details,
 * employment and pay terms, tax fields, bank and fund details, and processing status fields.
 * Because the class carries DataContract, only properties marked DataMember are part of the
 * contract. TFNPensioner, TFNTaxOffset, and the trailing status, date and error fields are left
 * out of it. Validation attributes cap lengths and, on many fields, forbid quote characters.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class OnBoardingView : IExtensibleDataObject
    {
        /// <summary>
        /// Has no DataMember; it only holds the unknown members that IExtensibleDataObject keeps
        /// during deserialisation.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? OnBoardingId { get; set; }

        /// <summary>
        /// EmpCode has no Required or length rule, so it may be empty on input.
        /// </summary>
        [DataMember]
        public string EmpCode { get; set; }
        /// <summary>
        /// The name fields use a pattern that forbids only double quotes, so "O'Brien" passes here,
        /// though it would fail the stricter pattern on Title.
        /// </summary>
        [DataMember]
        [Required]
        [RegularExpression("([^\"])*")]
        [StringLength(30)]
        public string FirstName { get; set; }
        [DataMember]
        [Required]
        [RegularExpression("([^\"])*")]
        [StringLength(50)]
        public string Surname { get; set; }

        /// <summary>
        /// Optional: null or empty passes both the pattern and the length check, and only a
        /// supplied value over 15 characters fails.
        /// </summary>
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(15)]
        public string MiddleName { get; set; }
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(15)]
        public string PreferredName { get; set; }
        /// <summary>
        /// This pattern forbids both single and double quotes anywhere in the value.
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(50)]
        public string Title { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(6)]
        public string Gender { get; set; }
        [DataMember]
        public DateTime? DateOfBirth { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(30)]
        public string MaritalStatus { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string Telephone { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public string Mobile { get; set; }
        /// <summary>
        /// The email allows apostrophes but not double quotes, and no format check applies beyond
        /// the length cap.
        /// </summary>
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(100)]
        public string PersonalEmail { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string PayrollCompany { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(60)]
        public string JobClassification { get; set; }
        [DataMember]
        [StringLength(50)]
        public string BasisOfEmployment { get; set; }
        [DataMember]
        public DateTime? HiredDate { get; set; }
        /// <summary>
        /// The pay amounts are nullable, so an omitted value stays null instead of becoming zero.
        /// </summary>
        [DataMember]
        public decimal? YearlySalary { get; set; }
        [DataMember]
        public decimal? NormalHours { get; set; }
        [DataMember]
        [StringLength(10)]
        public string PayFrequency { get; set; }
        [DataMember]
        public decimal? NormalRate { get; set; }
        /// <summary>
        /// Street and suburb allow apostrophes, so a value such as "O'Connell St" passes.
        /// </summary>
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(225)]
        public string Street { get; set; }
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(40)]
        public string SuburbCity { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string State { get; set; }
        /// <summary>
        /// StringLength sets only a maximum: "300" passes, while "30000" fails at five characters.
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(4)]
        public string Postcode { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(100)]
        public string Country { get; set; }
        /// <summary>
        /// The postal address fields repeat the residential rules field for field.
        /// </summary>
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(225)]
        public string PostalStreet { get; set; }
        [DataMember]
        [RegularExpression("([^\"])*")]
        [StringLength(40)]
        public string PostalSuburbCity { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string PostalState { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(4)]
        public string PostalPostcode { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(100)]
        public string PostalCountry { get; set; }
        /// <summary>
        /// TFN is capped at 9 characters with no minimum, so shorter values pass.
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(9)]
        public string TFN { get; set; }
        /// <summary>
        /// Nullable flags keep an unanswered question distinct from false.
        /// </summary>
        [DataMember]
        public bool? AustralianResident { get; set; }
        [DataMember]
        public bool? WorkingHolidayMaker { get; set; }
        [DataMember]
        public string VisaCountry { get; set; }
        [DataMember]
        public bool? HECS { get; set; }
        [DataMember]
        public bool? SFSS { get; set; }
        [DataMember]
        [StringLength(50)]
        public string BasisOfPayment { get; set; }
        [DataMember]
        [StringLength(20)]
        public string TFNForSuper { get; set; }
        /// <summary>
        /// Lacks DataMember, so it sits outside the data contract even though its neighbours are
        /// inside it.
        /// </summary>
        public bool? TFNPensioner { get; set; }
        [DataMember]
        public bool? TFNTaxFree { get; set; }
        /// <summary>
        /// Likewise outside the contract, unlike TFNTaxFree just above it.
        /// </summary>
        public bool? TFNTaxOffset { get; set; }
        [DataMember]
        [StringLength(50)]
        public string TFNPreviousSurname { get; set; }
        [DataMember]
        [StringLength(50)]
        public string ReportingTo { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(7)]
        public string BSBCode { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(50)]
        public string BankName { get; set; }
        /// <summary>
        /// The bank fields reject quotes, and AccountNumber is text, so leading zeros are kept.
        /// </summary>
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(50)]
        public string AccountNumber { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(50)]
        public string AccountName { get; set; }
        [DataMember]
        [StringLength(20)]
        public string MembershipNumber { get; set; }
        [DataMember]
        public bool? DefaultFund { get; set; }
        [DataMember]
        [StringLength(30)]
        public string USI { get; set; }
        [DataMember]
        public bool? SMSF { get; set; }
        /// <summary>
        /// ESA accepts up to 500 characters, with no restriction on which characters.
        /// </summary>
        [DataMember]
        [StringLength(500)]
        public string ESA { get; set; }
        [DataMember]
        [StringLength(11)]
        public string ABN { get; set; }
        [DataMember]
        [StringLength(11)]
        public string FundABN { get; set; }
        [DataMember]
        [StringLength(200)]
        public string FundName { get; set; }
        [DataMember]
        [StringLength(10)]
        public string FundBSB { get; set; }
        [DataMember]
        [StringLength(50)]
        public string FundAccountNumber { get; set; }
        [DataMember]
        public bool? TFNEmployeeDeclaration { get; set; }
        /// <summary>
        /// SpecifyTaxRate is a decimal, so it keeps the supplied value without binary rounding.
        /// </summary>
        [DataMember]
        public decimal? SpecifyTaxRate { get; set; }
        [DataMember]
        public bool? ABNPayeeDeclaration { get; set; }
        [DataMember]
        public bool? OnBoarding { get; set; }
        [DataMember]
        [StringLength(255)]
        public string ReferenceNumber { get; set; }
        [DataMember]
        [StringLength(500)]
        public string Comment { get; set; }
        [DataMember]
        public DateTime? TFNDateSigned { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string TaxScaleCode { get; set; }
        [DataMember]
        public bool? ATOConsent { get; set; }
        /// <summary>
        /// The fund address and phone fields have no length or pattern rules.
        /// </summary>
        [DataMember]
        public string FundAddress1 { get; set; }
        [DataMember]
        public string FundAddress2 { get; set; }
        [DataMember]
        public string FundSuburb { get; set; }
        [DataMember]
        public string FundState { get; set; }
        [DataMember]
        public string FundPostcode { get; set; }
        [DataMember]
        public string FundPhone { get; set; }
        [DataMember]
        [RegularExpression("([^'\"])*")]
        [StringLength(10)]
        public string PayClass { get; set; }
        public string ChangeStatus { get; set; }
        public DateTime? ReceivedDate { get; set; }
        public DateTime? PickedUpDate { get; set; }
        public DateTime? RejectDate { get; set; }

        public string ErrorMessage { get; set; }
    }
}
