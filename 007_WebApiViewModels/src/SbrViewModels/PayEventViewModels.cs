/*
 * Declares data classes for pay event records, described by DataAnnotations attributes: a payer
 * record, a payee record, allowance, deduction and termination payment items for a payee, and a
 * settings bag. None of the classes has logic of its own. A caller fills the properties, and a
 * validator such as Validator.TryValidateObject reads the Required, StringLength and
 * RegularExpression attributes to accept or reject them. Records refer to one another only through
 * int properties such as PayEvntID and PayEvntEmpID, so the code that fills them must keep those
 * ids consistent.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Web.Http;

namespace WebApiViewModels.SbrViewModels
{
    /// <summary>
    /// Holds one payee's figures for a pay event. In this class every nullable Decimal, DateTime
    /// and Boolean property is marked Required, so each one fails validation when left null. Zero,
    /// false or any date counts as set. None of the string properties is Required, so each of them
    /// passes when null.
    /// </summary>
    public class PayEvnt0002EmpView 
    {
		[DataMember]
		[Required]
		public virtual int idPayEvntEmp {get; set; } 

		[DataMember]
		[Required]
		public virtual int PayEvntID {get; set; } 

		[DataMember]
		[Required]
		public virtual int EmployeeID {get; set; } 

        /// <summary>
        /// The pattern excludes single and double quote characters. RegularExpressionAttribute
        /// requires the whole value to match, so a quote anywhere fails the check, as in ab'c. Null
        /// and empty strings pass. StringLength sets a maximum of 11 characters, so a 12-character
        /// value fails.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(11)]
		[DataMember]
		public virtual string PayeeTFN {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(11)]
		[DataMember]
		public virtual string ContractorABN {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string PayeePayrollID {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(40)]
		[DataMember]
		public virtual string PayeeFamilyName {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(40)]
		[DataMember]
		public virtual string PayeeFirstName {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(40)]
		[DataMember]
		public virtual string PayeeOtherName {get; set; } 

		/// <summary>
		/// The birth date is split into three ints with no range attributes. A day of 0 or a month
		/// of 13 therefore passes validation, and nothing here checks that the three values form a
		/// real date.
		/// </summary>
		[DataMember]
		public virtual int PayeeDayofBirth {get; set; } 

		[DataMember]
		public virtual int PayeeMonthofBirth {get; set; } 

		[DataMember]
		public virtual int PayeeYearofBirth {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(38)]
		[DataMember]
		public virtual string PayeeAddressLine1 {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(38)]
		[DataMember]
		public virtual string PayeeAddressLine2 {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(46)]
		[DataMember]
		public virtual string PayeeSuburbOrTown {get; set; } 

        /// <summary>
        /// At most 3 characters, so a four-letter value fails. Shorter or empty values pass because
        /// there is no minimum length.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(3)]
		[DataMember]
		public virtual string PayeeStateOrTerritory {get; set; } 

        /// <summary>
        /// At most 4 characters, so a five-digit value fails. No attribute requires the characters
        /// to be digits.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(4)]
		[DataMember]
		public virtual string PayeePostcode {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(2)]
		[DataMember]
		public virtual string PayeeCountryCode {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string PayeeEmailAddress {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(15)]
		[DataMember]
		public virtual string PayeePhoneNumber {get; set; } 

		/// <summary>
		/// Required rejects only null here, so any date passes, including DateTime.MinValue.
		/// Nothing compares commencement with cessation.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.DateTime? PayeeCommencementDate {get; set; } 

		[Required]
		[DataMember]
		public virtual System.DateTime? PayeeCessationDate {get; set; } 

		/// <summary>
		/// These two dates are non-nullable, so they default to DateTime.MinValue when unset. No
		/// attribute compares the start with the end.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.DateTime PeriodStartDate {get; set; } 

		[Required]
		[DataMember]
		public virtual System.DateTime PeriodEndDate {get; set; } 

		/// <summary>
		/// As a plain Boolean it defaults to false when the caller never sets it.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.Boolean FinalEventIndicator {get; set; } 

		/// <summary>
		/// Required rejects only null, so 0 is an accepted amount. Negative amounts pass too,
		/// because no Range attribute limits any of the figures below.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.Decimal? InbPayeeGrossPayments {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? InbPayeeCdepPaymentAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? InbPayeeTotalInbPaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? InbPayeeExemptForeignIncomeAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeVoluntaryAgreementGrossPayment {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTotalVoluntaryAgreementPaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PsiPayeeLabourHireGrossPayment {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PsiPayeeTotalLabourHirePaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeOtherSpecifiedGrossPayments {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTotalOtherSpecifiedPaymentsPaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeJpdaForeignEmploymentIncomeGrossAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeJpdaForeignEmploymentIncomeForeignTaxPaid {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTotalFeiJpdaPaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeWorkingHolidayMakerGrossPayment {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeWorkingHolidayMakerPaygwAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeGrossPaymentsForeignEmployment {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeForeignEmploymentIncomeForeignTaxPaid {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTotalFeiPaygwAmount {get; set; } 

        /// <summary>
        /// Limited to one character. With no Required, null or empty passes, while a two-character
        /// value such as AB fails.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(1)]
		[DataMember]
		public virtual string PayeeLumpSumPaymentAType {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeLumpSumPaymentA {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeLumpSumPaymentB {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeLumpSumPaymentD {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeLumpSumPaymentE {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? SuperGuaranteeAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? OteAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? ReportableEmployerSuperContribution {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeRfbTaxableAmount {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeRfbExemptAmount {get; set; } 

        /// <summary>
        /// One character at most. As with the other type codes, no attribute restricts which
        /// character is allowed.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(1)]
		[DataMember]
		public virtual string TfndPayeeEmploymentTypeCode {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(25)]
		[DataMember]
		public virtual string TfndPayeeResidencyStatus {get; set; } 

		/// <summary>
		/// Required on a nullable Boolean rejects only null, so false is a valid answer and stays
		/// distinct from a value that was never supplied.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.Boolean? TfndPayeeTaxFreeThresholdClaimed {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Boolean? PayeeHelpIndicator {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Boolean? PayeeTradeSupportLoanIndicator {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Boolean? PayeeStudentLoanIndicator {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Boolean? PayeeSeniorAustralianTaxOffsetClaimed {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTaxOffsetVariationAmount {get; set; } 

        /// <summary>
        /// The declarer and declaration properties below are validated separately. No attribute
        /// requires the identifier when a declaration date or acceptance flag is present.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(100)]
		[DataMember]
		public virtual string PayeeDeclarerIdentifier {get; set; } 

		[Required]
		[DataMember]
		public virtual System.DateTime? PayeeDeclarationDate {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Boolean? PayeeDeclarationAcceptanceIndicator {get; set; } 

		/// <summary>
		/// Has no validation attributes, so any text or null is accepted.
		/// </summary>
		[DataMember]
		public virtual string ErrorMessage {get;set;}
		
	}

    /// <summary>
    /// Holds the payer part of a pay event. Unlike the payee record, only idPayEvnt is marked
    /// Required here. The nullable totals have no Required, so they pass as null, and the
    /// non-nullable DateTime and Boolean properties default to MinValue and false.
    /// </summary>
    public class PayEvnt0002View 
    {
		[DataMember]
		[Required]
		public virtual int idPayEvnt {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string BmsId {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(11)]
		[DataMember]
		public virtual string PayerAbn {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(11)]
		[DataMember]
		public virtual string PayerWpn {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(3)]
		[DataMember]
		public virtual string PayerBranchCode {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string PayerOrganisationName {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string PayerContactName {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string PayerEmailAddress {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(15)]
		[DataMember]
		public virtual string PayerBusinessHoursPhoneNumber {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(38)]
		[DataMember]
		public virtual string PayerAddressLine1 {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(38)]
		[DataMember]
		public virtual string PayerAddressLine2 {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(46)]
		[DataMember]
		public virtual string PayerSuburbOrTown {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(3)]
		[DataMember]
		public virtual string PayerStateOrTerritory {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(4)]
		[DataMember]
		public virtual string PayerPostcode {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(2)]
		[DataMember]
		public virtual string PayerCountryCode {get; set; } 

		[DataMember]
		public virtual System.DateTime PayUpdateDate {get; set; } 

		/// <summary>
		/// A plain int with no link to the payee records. Nothing in this class checks it against
		/// how many payee records exist.
		/// </summary>
		[DataMember]
		public virtual int PayeeRecordCount {get; set; } 

		[DataMember]
		public virtual System.DateTime RunDateTimeStamp {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string SubmissionId {get; set; } 

		/// <summary>
		/// Defaults to false when not set.
		/// </summary>
		[DataMember]
		public virtual System.Boolean FullFileReplacementIndicator {get; set; } 

		/// <summary>
		/// Both totals are nullable without Required, so null passes validation. No code in this
		/// class derives them from the payee amounts.
		/// </summary>
		[DataMember]
		public virtual System.Decimal? PayerTotalPaygwAmount {get; set; } 

		[DataMember]
		public virtual System.Decimal? PayerTotalGrossPayments {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string RpPayerDeclarerIdentifier {get; set; } 

		/// <summary>
		/// Non-nullable, so an unset declaration date reads as DateTime.MinValue rather than null.
		/// </summary>
		[DataMember]
		public virtual System.DateTime RpPayerDeclarationDate {get; set; } 

		[DataMember]
		public virtual System.Boolean RpPayerDeclarationAcceptanceIndicator {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(11)]
		[DataMember]
		public virtual string IntRegisteredAgentAbn {get; set; } 

        /// <summary>
        /// At most 8 characters, shorter than the 11 allowed for the agent ABN above.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(8)]
		[DataMember]
		public virtual string IntRegisteredAgentNumber {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string IntRegisteredAgentContactName {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string IntRegisteredAgentEmailAddress {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(15)]
		[DataMember]
		public virtual string IntRegisteredAgentBusinessHoursPhoneNumber {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(200)]
		[DataMember]
		public virtual string IntRegisteredAgentDeclarerIdentifier {get; set; } 

		[DataMember]
		public virtual System.DateTime IntRegisteredAgentDeclarationDate {get; set; } 

		[DataMember]
		public virtual System.Boolean IntRegisteredAgentDeclarationAcceptanceIndicator {get; set; } 

		/// <summary>
		/// Carries no validation attributes, so any text or null is accepted.
		/// </summary>
		[DataMember]
		public virtual string ErrorMessage {get;set;}
	}

    /// <summary>
    /// Plain settings bag with no attributes, so none of its values are checked by the annotations
    /// used in the other classes. All properties are public strings or ints that start as null or
    /// 0.
    /// </summary>
    public class PayEventParams
    {
        public string workingDirectory { get; set; }
        public string ReportType { get; set; }

        /// <summary>
        /// These three values are stored as plain strings with no length limit or pattern.
        /// </summary>
        public string AusKeyXml { get; set; }
        public string AusKeyId { get; set; }
        public string AusKeyPassword { get; set; }
        public string PayrollCompany { get; set; }
        public string BmsId { get; set; }
        public string BmsVendor { get; set; }
        public string BmsName { get; set; }
        public string BmsVersion { get; set; }

        public string Ebms3ServiceName { get; set; }
        public string Ebms3Action { get; set; }
        public string Ebms3Type { get; set; }
        /// <summary>
        /// Both default to 0 when unset, and no range limit applies here.
        /// </summary>
        public int RetrySeconds { get; set; }
        public int RetryCount { get; set; }

    }

    /// <summary>
    /// Child item of a payee record, linked only through PayEvntEmpID. Several items may share the
    /// same PayEvntEmpID, because nothing here makes that id unique.
    /// </summary>
    public class PayEvnt0003EmpAllowanceItemView 
    {
		[DataMember]
		[Required]
		public virtual int idPayEvntEmpAllowanceItem {get; set; } 

		[DataMember]
		[Required]
		public virtual int PayEvntEmpID {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(15)]
		[DataMember]
		public virtual string AllowanceType {get; set; } 

        /// <summary>
        /// The code does not tie this property to AllowanceType. Either or both may be null, and
        /// each passes on its own limits of 15 and 40 characters.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(40)]
		[DataMember]
		public virtual string OtherAllowanceType {get; set; } 

		/// <summary>
		/// Required rejects only null, so an allowance of 0 passes.
		/// </summary>
		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeAllowanceAmount {get; set; } 
	}

    /// <summary>
    /// Child item of a payee record, linked only through PayEvntEmpID, with a 20-character cap on
    /// the deduction type and a Required amount that rejects only null.
    /// </summary>
    public class PayEvnt0003EmpDeductionItemView 
    {
		[DataMember]
		[Required]
		public virtual int idPayEvntEmpDeductionItem {get; set; } 

		[DataMember]
		[Required]
		public virtual int PayEvntEmpID {get; set; } 

        [RegularExpression(@"([^'\""])*")]
		[StringLength(20)]
		[DataMember]
		public virtual string DeductionType {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeDeductionAmount {get; set; } 
	}

    /// <summary>
    /// Child item of a payee record, linked only through PayEvntEmpID. Its payment date and three
    /// amounts are nullable and Required, so each must be set, though zero passes.
    /// </summary>
    public class PayEvnt0003EmpEtpView 
    {
		[DataMember]
		[Required]
		public virtual int idPayEvntEmpEtp {get; set; } 

		[DataMember]
		[Required]
		public virtual int PayEvntEmpID {get; set; } 

        /// <summary>
        /// One character at most. Null passes because there is no Required, while a two-character
        /// value fails.
        /// </summary>
        [RegularExpression(@"([^'\""])*")]
		[StringLength(1)]
		[DataMember]
		public virtual string EtpCode {get; set; } 

		[Required]
		[DataMember]
		public virtual System.DateTime? PayeeEtpPaymentDate {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTerminationPaymentTaxFreeComponent {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTerminationPaymentTaxableComponent {get; set; } 

		[Required]
		[DataMember]
		public virtual System.Decimal? PayeeTotalEtpPaygwAmount {get; set; } 
	}
}
