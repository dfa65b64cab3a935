/*
 * Carries one requested change to an employee's pay, tax, award and termination details as a data
 * contract. Each string field is bounded by a maximum length and a pattern that rejects quote
 * characters, and several must also name a member of an enum. Members marked [DataMember] pass
 * through the DataContractSerializer, and ExtensionData keeps any unknown members that arrive.
 * Nullable properties let a request leave a value unset instead of sending a default. The checks
 * run only when a caller validates the object with the DataAnnotations validator, because the
 * class holds no logic of its own.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using static WebApiViewModels.Utils.EmployeeEnums;

namespace WebApiViewModels.ViewModels
{
    [DataContract]
    public class ChangeEmployeeDetailView : IExtensibleDataObject
    {
        /// <summary>
        /// Receives members in an incoming payload that this contract does not define, so
        /// serializing the object again writes them back out unchanged.
        /// </summary>
        public virtual ExtensionDataObject ExtensionData { get; set; }
        [DataMember]
        public int? ChangeEmployeeDetailId { get; set; }
        [DataMember]
        public int? ChangeEmployeeId { get; set; }
        /// <summary>
        /// Required, at most 20 characters, and must name an EChangeType member. The regular
        /// expression must match the whole string, so any apostrophe or double quote fails;
        /// "O'Neil", for example, is rejected. A null value passes the pattern and length checks
        /// but fails Required.
        /// </summary>
        [EnumDataType(typeof(EChangeType)), DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20), Required]
        public string ChangeType { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"),
        StringLength(20)]
        public string ChangeStatus { get; set; }
        /// <summary>
        /// Limited to nine characters. The attributes check only length and quotes, so the value is
        /// not required to be digits.
        /// </summary>
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(9)]
        public string TFN { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(11)]
        public string ABN { get; set; }
        /// <summary>
        /// Must name an EBasisOfPayment member and be at most 20 characters. A null value is
        /// accepted because the field is not Required.
        /// </summary>
        [DataMember, EnumDataType(typeof(EBasisOfPayment)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20)]
        public string BasisOfPayment { get; set; }
        [DataMember]
        public bool? IsAustralianResident { get; set; }
        /// <summary>
        /// This property has no [DataMember], so the DataContractSerializer neither reads nor
        /// writes it, unlike the properties around it.
        /// </summary>
        public bool? IsWorkingHolidayMaker { get; set; }
        [DataMember, StringLength(100)]
        public string VisaCountry { get; set; }
        [DataMember]
        public bool? MedicareClaimsReduction { get; set; }
        [DataMember]
        public int? MedicareNumberOfChildren { get; set; }
        [DataMember]
        public bool? HECS { get; set; }
        [DataMember]
        public bool? SFSS { get; set; }
        /// <summary>
        /// Must name an EGenerateAutoPay member, and its length limit of 14 is shorter than the 20
        /// used by most enum-backed fields.
        /// </summary>
        [DataMember, EnumDataType(typeof(EGenerateAutoPay)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(14)]
        public string GenerateAutopay { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(30)]
        public string EmploymentType { get; set; }
        [DataMember]
        public decimal? MinimumPay { get; set; }
        [DataMember]
        public decimal? MaximumPay { get; set; }
        [DataMember]
        public decimal? ServiceHoursToDate { get; set; }
        [DataMember]
        public decimal? NormalHours { get; set; }
        /// <summary>
        /// No length limit applies here. Because the property is virtual, a derived class can
        /// replace it.
        /// </summary>
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters")]
        public virtual string PayClass { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(30)]
        public string RateIncreaseCode { get; set; }
        [DataMember]
        public decimal? YearlySalary { get; set; }
        [DataMember] public decimal? AutopayAmount { get; set; }
        [DataMember] public decimal? NormalRate { get; set; }
        [DataMember] public decimal? TimeAndHalfRate { get; set; }
        [DataMember] public decimal? DoubleTimeRate { get; set; }
        [DataMember] public decimal? OtherRate { get; set; }
        [DataMember] public decimal? AwardRate { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(50)]
        public string DefaultCostAccount { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(10)]
        public string WorkPlannerCode { get; set; }
        [DataMember]
        public DateTime? TerminationDate { get; set; }
        /// <summary>
        /// The pattern here excludes only double quotes, so a value such as "Employee's request"
        /// passes, while the same text would fail on the other string fields.
        /// </summary>
        [DataMember, RegularExpression(@"([^\""])*", ErrorMessage = "Invalid Characters"), StringLength(50)]
        public string TerminationReason { get; set; }
        [DataMember]
        public bool? NZStudentLoan { get; set; }
        [DataMember]
        public bool? NZSpecifySLRate { get; set; }
        [DataMember]
        public decimal? NZStudentLoanTaxRate { get; set; }
        [DataMember]
        public bool? NZExcludeFromEMS { get; set; }
        [DataMember]
        public bool? NZWithholdingTax { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20)]
        public string IRDEmployeeName { get; set; }
        [DataMember]
        public DateTime? TFNDateSigned { get; set; }
        [DataMember,
        EnumDataType(typeof(ETfnForSuper)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20)]
        public string TFNForSuper { get; set; }
        /// <summary>
        /// Like PayClass, this has a quote check but no length limit, and it can be overridden.
        /// </summary>
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters")]
        public virtual string TaxScaleCode { get; set; }
        [DataMember]
        public decimal? SpecifyTaxRate { get; set; }
        [DataMember]
        public bool? FamilyTaxBenefit { get; set; }
        [DataMember]
        public bool? OtherRebates { get; set; }
        [DataMember]
        public decimal? TotalRebates { get; set; }
        [DataMember]
        public bool? DailyTaxing { get; set; }
        [DataMember]
        public DateTime? VariationDate { get; set; }
        [DataMember]
        public decimal? ReportableFringeBenefit { get; set; }
        [DataMember]
        public decimal? OtherIncome { get; set; }
        [DataMember]
        public decimal? NonCashBenefit { get; set; }
        [DataMember, EnumDataType(typeof(EPaymentType)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(30)]
        public string PaymentType { get; set; }
        [DataMember, EnumDataType(typeof(EEarningsType)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(20)]
        public string EarningsType { get; set; }
        [DataMember, RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(10)]
        public string ContractHoursCode { get; set; }
        /// <summary>
        /// Must name an EAutopayType member, and at 22 characters its limit differs from the other
        /// enum fields.
        /// </summary>
        [DataMember, EnumDataType(typeof(EAutopayType)),
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(22)]
        public string AutopayType { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(10)]
        public string WorkPatternCode { get; set; }
        [DataMember]
        public int? WorkPatternCycleStartDay { get; set; }
        [DataMember]
        public DateTime? WorkPatternEffectiveFrom { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(12)]
        public string AwardCode { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(10)]
        public string AwardClassificationCode { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(10)]
        public string AwardCategoryCode { get; set; }
        [DataMember,
        RegularExpression(@"([^'\""])*", ErrorMessage = "Invalid Characters"), StringLength(30)]
        public string AwardConditionGroup { get; set; }
        [DataMember]
        public decimal? AwardUseThisRate { get; set; }
        [DataMember]
        public decimal? AwardNormalHours { get; set; }
        [DataMember]
        public decimal? AwardYearlySalary { get; set; }

        /// <summary>
        /// PersonalEmail through ATOConsent have no [DataMember] or validation attributes. The
        /// serializer skips them, so they hold only values that are set in code.
        /// </summary>
        public string PersonalEmail { get; set; }
        public string BasisOfEmployment { get; set; }
        public bool? TFNPensioner { get; set; }
        public bool? TFNTaxFree { get; set; }
        public bool? TFNTaxOffset { get; set; }
        public string TFNPreviousSurname { get; set; }
        public string ReportingTo { get; set; }
        public bool? TFNEmployeeDeclaration { get; set; }
        public bool? ABNPayeeDeclaration { get; set; }
        public bool? ATOConsent { get; set; }
        /// <summary>
        /// These two properties carry [DataMember] again, so they are serialized like the earlier
        /// members.
        /// </summary>
        [DataMember]
        public bool? IsAnnualisedSalary { get; set; }
        [DataMember]
        public DateTime? AnnualisedAnniversaryDate { get; set; }
    }
}
