/*
 * Declares data holders for pay-event records and for a staged employee change, with no behaviour
 * beyond storing property values. There are two parallel sets, 0002 and 0003, and each has a
 * header type, a per-payee type and three child item types for allowances, deductions and Etp
 * entries. The types hold no object references to one another, so any grouping rests on integer
 * fields such as PayEvntEmpID, EmployeeID and PeriodID that callers fill in. Every property is a
 * public virtual auto-property, so a subclass can override any of them. StagedEmployee is public,
 * while the other classes have no modifier and so get C#'s default internal access.
 */
using System;

namespace DorriRex.Entities
{
    /// <summary>
    /// Header record of a 0002 pay event, holding payer identity, contact and address, submission
    /// totals, and two declaration blocks prefixed Rp and Int. Its fields are independent of each
    /// other. Nothing here checks that PayeeRecordCount matches the number of PayEvnt0002Emp
    /// records, or that the totals equal the sum of payee amounts.
    /// </summary>
    class PayEvnt0002
    {
        /// <summary>
        /// The empty constructor leaves every property at its default: null for strings and
        /// nullable types, 0 for int and false for bool.
        /// </summary>
        public PayEvnt0002() { }
        /// <summary>
        /// This is a plain int, so it reads 0 until assigned, and an unsaved header cannot be told
        /// apart from one whose key really is 0.
        /// </summary>
        public virtual int idPayEvnt { get; set; }
        public virtual string BmsId { get; set; }
        public virtual string PayerAbn { get; set; }
        public virtual string PayerWpn { get; set; }
        public virtual string PayerBranchCode { get; set; }
        public virtual string PayerOrganisationName { get; set; }
        public virtual string PayerContactName { get; set; }
        public virtual string PayerEmailAddress { get; set; }
        public virtual string PayerBusinessHoursPhoneNumber { get; set; }
        public virtual string PayerAddressLine1 { get; set; }
        public virtual string PayerAddressLine2 { get; set; }
        public virtual string PayerSuburbOrTown { get; set; }
        public virtual string PayerStateOrTerritory { get; set; }
        public virtual string PayerPostcode { get; set; }
        public virtual string PayerCountryCode { get; set; }
        /// <summary>
        /// Dates are DateTime? so an unset date stays null instead of taking DateTime's default
        /// value.
        /// </summary>
        public virtual DateTime? PayUpdateDate { get; set; }
        /// <summary>
        /// Unlike the nullable totals around it, this is a plain int. When unset it reads 0, so
        /// "not filled in" and "no payees" look the same.
        /// </summary>
        public virtual int PayeeRecordCount { get; set; }
        public virtual DateTime? RunDateTimeStamp { get; set; }
        public virtual string SubmissionId { get; set; }
        /// <summary>
        /// A bool? has three states: null when unset, then true or false. Code reading it with
        /// .Value throws InvalidOperationException when it is null.
        /// </summary>
        public virtual bool? FullFileReplacementIndicator { get; set; }
        /// <summary>
        /// Amounts in the pay-event types are double?, while StagedEmployee uses decimal?. C# needs
        /// an explicit cast in either direction, for example (double?)someDecimal, and the
        /// decimal-to-double cast can lose digits beyond double's precision.
        /// </summary>
        public virtual double? PayerTotalPaygwAmount { get; set; }
        public virtual double? PayerTotalGrossPayments { get; set; }
        /// <summary>
        /// Declarer identifier, declaration date and acceptance indicator form one declaration; the
        /// Int block below repeats the same three-part shape.
        /// </summary>
        public virtual string RpPayerDeclarerIdentifier { get; set; }
        public virtual DateTime? RpPayerDeclarationDate { get; set; }
        public virtual bool? RpPayerDeclarationAcceptanceIndicator { get; set; }
        /// <summary>
        /// Every field of the Int block is a string or a nullable type, so a submission with no
        /// agent is simply all nulls here.
        /// </summary>
        public virtual string IntRegisteredAgentAbn { get; set; }
        public virtual string IntRegisteredAgentNumber { get; set; }
        public virtual string IntRegisteredAgentContactName { get; set; }
        public virtual string IntRegisteredAgentEmailAddress { get; set; }
        public virtual string IntRegisteredAgentBusinessHoursPhoneNumber { get; set; }
        public virtual string IntRegisteredAgentDeclarerIdentifier { get; set; }
        public virtual DateTime? IntRegisteredAgentDeclarationDate { get; set; }
        public virtual bool? IntRegisteredAgentDeclarationAcceptanceIndicator { get; set; }

    }

    /// <summary>
    /// Per-payee line of a 0002 pay event. EmployeeID and PeriodID tie it to an employee and a
    /// period by plain int value, and idPayEvntEmp is its own key. No field here refers to the
    /// header's idPayEvnt, so which header a payee belongs to is not recorded in this type.
    /// </summary>
    class PayEvnt0002Emp
    {
        public PayEvnt0002Emp() { }
        public virtual int idPayEvntEmp { get; set; }
        public virtual int EmployeeID { get; set; }
        public virtual int PeriodID { get; set; }
        /// <summary>
        /// PayeeTFN and ContractorABN are separate strings, and nothing here stops both, or
        /// neither, from being set.
        /// </summary>
        public virtual string PayeeTFN { get; set; }
        public virtual string ContractorABN { get; set; }
        public virtual string PayeePayrollID { get; set; }
        public virtual string PayeeFamilyName { get; set; }
        public virtual string PayeeFirstName { get; set; }
        public virtual string PayeeOtherName { get; set; }
        /// <summary>
        /// Birth date is split into three int? parts stored exactly as given. new DateTime(year,
        /// month, day) throws ArgumentOutOfRangeException for a part set such as day 31 with month
        /// 2, and a null part must be checked before .Value is read.
        /// </summary>
        public virtual int? PayeeDayofBirth { get; set; }
        public virtual int? PayeeMonthofBirth { get; set; }
        public virtual int? PayeeYearofBirth { get; set; }
        public virtual string PayeeAddressLine1 { get; set; }
        public virtual string PayeeSuburbOrTown { get; set; }
        public virtual string PayeeStateOrTerritory { get; set; }
        public virtual string PayeePostcode { get; set; }
        public virtual string PayeeCountryCode { get; set; }
        public virtual string PayeeEmailAddress { get; set; }
        public virtual string PayeePhoneNumber { get; set; }
        public virtual DateTime? PayeeCommencementDate { get; set; }
        public virtual DateTime? PayeeCessationDate { get; set; }
        /// <summary>
        /// Period start and end are independent nullable dates; no ordering between them is
        /// enforced.
        /// </summary>
        public virtual DateTime? PeriodStartDate { get; set; }
        public virtual DateTime? PeriodEndDate { get; set; }
        /// <summary>
        /// The bool? lets null stand for "not stated" as distinct from false.
        /// </summary>
        public virtual bool? FinalEventIndicator { get; set; }
        /// <summary>
        /// From here through PayeeTotalFeiPaygwAmount, amounts mostly come as gross and withheld
        /// pairs per income category (Inb, voluntary agreement, Psi labour hire, other specified,
        /// Jpda, working holiday maker, foreign employment). Each is nullable, so an unused
        /// category stays null rather than 0.
        /// </summary>
        public virtual double? InbPayeeGrossPayments { get; set; }
        public virtual double? InbPayeeCdepPaymentAmount { get; set; }
        public virtual double? InbPayeeTotalInbPaygwAmount { get; set; }
        public virtual double? InbPayeeExemptForeignIncomeAmount { get; set; }
        public virtual double? PayeeVoluntaryAgreementGrossPayment { get; set; }
        public virtual double? PayeeTotalVoluntaryAgreementPaygwAmount { get; set; }
        public virtual double? PsiPayeeLabourHireGrossPayment { get; set; }
        public virtual double? PsiPayeeTotalLabourHirePaygwAmount { get; set; }
        public virtual double? PayeeOtherSpecifiedGrossPayments { get; set; }
        public virtual double? PayeeTotalOtherSpecifiedPaymentsPaygwAmount { get; set; }
        public virtual double? PayeeJpdaForeignEmploymentIncomeGrossAmount { get; set; }
        public virtual double? PayeeJpdaForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public virtual double? PayeeTotalFeiJpdaPaygwAmount { get; set; }
        public virtual double? PayeeWorkingHolidayMakerGrossPayment { get; set; }
        public virtual double? PayeeWorkingHolidayMakerPaygwAmount { get; set; }
        public virtual double? PayeeGrossPaymentsForeignEmployment { get; set; }
        public virtual double? PayeeForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public virtual double? PayeeTotalFeiPaygwAmount { get; set; }
        /// <summary>
        /// Only lump sum A has a companion type string; B, D and E are bare amounts.
        /// </summary>
        public virtual string PayeeLumpSumPaymentAType { get; set; }
        public virtual double? PayeeLumpSumPaymentA { get; set; }
        public virtual double? PayeeLumpSumPaymentB { get; set; }
        public virtual double? PayeeLumpSumPaymentD { get; set; }
        public virtual double? PayeeLumpSumPaymentE { get; set; }
        /// <summary>
        /// Super figures are nullable doubles, like the other amounts, so a payee with no super
        /// reported keeps null.
        /// </summary>
        public virtual double? SuperGuaranteeAmount { get; set; }
        public virtual double? OteAmount { get; set; }
        public virtual double? ReportableEmployerSuperContribution { get; set; }
        /// <summary>
        /// Rfb is held as two separate amounts, taxable and exempt, with no combined total stored.
        /// </summary>
        public virtual double? PayeeRfbTaxableAmount { get; set; }
        public virtual double? PayeeRfbExemptAmount { get; set; }
        /// <summary>
        /// Tfnd fields mix string codes with a bool? flag, and their allowed code values are not
        /// defined in this type.
        /// </summary>
        public virtual string TfndPayeeEmploymentTypeCode { get; set; }
        public virtual string TfndPayeeResidencyStatus { get; set; }
        public virtual bool? TfndPayeeTaxFreeThresholdClaimed { get; set; }
        /// <summary>
        /// Each loan and offset flag is a separate bool?, so any combination, including all null,
        /// can be stored.
        /// </summary>
        public virtual bool? PayeeHelpIndicator { get; set; }
        public virtual bool? PayeeTradeSupportLoanIndicator { get; set; }
        public virtual bool? PayeeStudentLoanIndicator { get; set; }
        public virtual bool? PayeeSeniorAustralianTaxOffsetClaimed { get; set; }
        public virtual double? PayeeTaxOffsetVariationAmount { get; set; }
        /// <summary>
        /// Payee declaration with the same identifier, date and acceptance shape as the header's
        /// declarations.
        /// </summary>
        public virtual string PayeeDeclarerIdentifier { get; set; }
        public virtual DateTime? PayeeDeclarationDate { get; set; }
        public virtual bool? PayeeDeclarationAcceptanceIndicator { get; set; }
    }
    /// <summary>
    /// Allowance line belonging to a payee through the int PayEvntEmpID. Many items may share one
    /// PayEvntEmpID and nothing prevents duplicates. OtherAllowanceType sits beside AllowanceType
    /// as a second free-text field.
    /// </summary>
    class PayEvnt0002EmpAllowanceItem
    {
        public PayEvnt0002EmpAllowanceItem() { }
        public virtual int idPayEvntEmpAllowanceItem { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string AllowanceType { get; set; }
        public virtual string OtherAllowanceType { get; set; }
        public virtual double? PayeeAllowanceAmount { get; set; }
    }
    /// <summary>
    /// Deduction line keyed to a payee by PayEvntEmpID, holding a type string and a nullable
    /// amount.
    /// </summary>
    class PayEvnt0002EmpDeductionItem
    {
        public PayEvnt0002EmpDeductionItem() { }
        public virtual int idPayEvntEmpDeductionItem { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string DeductionType { get; set; }
        public virtual double? PayeeDeductionAmount { get; set; }
    }
    /// <summary>
    /// Etp entry keyed to a payee by PayEvntEmpID, carrying a code, a payment date, tax-free and
    /// taxable components, and the withheld total. The components are stored separately and are
    /// never summed here.
    /// </summary>
    class PayEvnt0002EmpEtp
    {
        public PayEvnt0002EmpEtp() { }
        public virtual int idPayEvntEmpEtp { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string EtpCode { get; set; }
        public virtual DateTime? PayeeEtpPaymentDate { get; set; }
        public virtual double? PayeeTerminationPaymentTaxFreeComponent { get; set; }
        public virtual double? PayeeTerminationPaymentTaxableComponent { get; set; }
        public virtual double? PayeeTotalEtpPaygwAmount { get; set; }

    }

    /// <summary>
    /// Header for the 0003 set. It has the same members as PayEvnt0002 plus
    /// PayerTotalATOGrossPayments. It is a separate class with no shared base, so code serving both
    /// sets has to map each property on its own.
    /// </summary>
    class PayEvnt0003
    {
        /// <summary>
        /// The empty constructor leaves every property at its default, as in the 0002 header.
        /// </summary>
        public PayEvnt0003() { }
        public virtual int idPayEvnt { get; set; }
        public virtual string BmsId { get; set; }
        public virtual string PayerAbn { get; set; }
        public virtual string PayerWpn { get; set; }
        public virtual string PayerBranchCode { get; set; }
        public virtual string PayerOrganisationName { get; set; }
        public virtual string PayerContactName { get; set; }
        public virtual string PayerEmailAddress { get; set; }
        public virtual string PayerBusinessHoursPhoneNumber { get; set; }
        public virtual string PayerAddressLine1 { get; set; }
        public virtual string PayerAddressLine2 { get; set; }
        public virtual string PayerSuburbOrTown { get; set; }
        public virtual string PayerStateOrTerritory { get; set; }
        public virtual string PayerPostcode { get; set; }
        public virtual string PayerCountryCode { get; set; }
        public virtual DateTime? PayUpdateDate { get; set; }
        public virtual int PayeeRecordCount { get; set; }
        public virtual DateTime? RunDateTimeStamp { get; set; }
        public virtual string SubmissionId { get; set; }
        public virtual bool? FullFileReplacementIndicator { get; set; }
        public virtual double? PayerTotalPaygwAmount { get; set; }
        public virtual double? PayerTotalGrossPayments { get; set; }
        /// <summary>
        /// This is the only property in the 0003 header with no counterpart in PayEvnt0002; it is a
        /// nullable double like the other totals.
        /// </summary>
        public virtual double? PayerTotalATOGrossPayments { get; set; }
        public virtual string RpPayerDeclarerIdentifier { get; set; }
        public virtual DateTime? RpPayerDeclarationDate { get; set; }
        public virtual bool? RpPayerDeclarationAcceptanceIndicator { get; set; }
        public virtual string IntRegisteredAgentAbn { get; set; }
        public virtual string IntRegisteredAgentNumber { get; set; }
        public virtual string IntRegisteredAgentContactName { get; set; }
        public virtual string IntRegisteredAgentEmailAddress { get; set; }
        public virtual string IntRegisteredAgentBusinessHoursPhoneNumber { get; set; }
        public virtual string IntRegisteredAgentDeclarerIdentifier { get; set; }
        public virtual DateTime? IntRegisteredAgentDeclarationDate { get; set; }
        public virtual bool? IntRegisteredAgentDeclarationAcceptanceIndicator { get; set; }
    }

    /// <summary>
    /// Per-payee line of the 0003 set with the same members as PayEvnt0002Emp. A change made to one
    /// class is not carried into the other.
    /// </summary>
    class PayEvnt0003Emp
    {
        public PayEvnt0003Emp() { }
        public virtual int idPayEvntEmp { get; set; }
        public virtual int EmployeeID { get; set; }
        public virtual int PeriodID { get; set; }
        public virtual string PayeeTFN { get; set; }
        public virtual string ContractorABN { get; set; }
        public virtual string PayeePayrollID { get; set; }
        public virtual string PayeeFamilyName { get; set; }
        public virtual string PayeeFirstName { get; set; }
        public virtual string PayeeOtherName { get; set; }
        /// <summary>
        /// As in the 0002 payee, date of birth is split into three unchecked int? parts.
        /// </summary>
        public virtual int? PayeeDayofBirth { get; set; }
        public virtual int? PayeeMonthofBirth { get; set; }
        public virtual int? PayeeYearofBirth { get; set; }
        public virtual string PayeeAddressLine1 { get; set; }
        public virtual string PayeeSuburbOrTown { get; set; }
        public virtual string PayeeStateOrTerritory { get; set; }
        public virtual string PayeePostcode { get; set; }
        public virtual string PayeeCountryCode { get; set; }
        public virtual string PayeeEmailAddress { get; set; }
        public virtual string PayeePhoneNumber { get; set; }
        public virtual DateTime? PayeeCommencementDate { get; set; }
        public virtual DateTime? PayeeCessationDate { get; set; }
        public virtual DateTime? PeriodStartDate { get; set; }
        public virtual DateTime? PeriodEndDate { get; set; }
        public virtual bool? FinalEventIndicator { get; set; }
        public virtual double? InbPayeeGrossPayments { get; set; }
        public virtual double? InbPayeeCdepPaymentAmount { get; set; }
        public virtual double? InbPayeeTotalInbPaygwAmount { get; set; }
        public virtual double? InbPayeeExemptForeignIncomeAmount { get; set; }
        public virtual double? PayeeVoluntaryAgreementGrossPayment { get; set; }
        public virtual double? PayeeTotalVoluntaryAgreementPaygwAmount { get; set; }
        public virtual double? PsiPayeeLabourHireGrossPayment { get; set; }
        public virtual double? PsiPayeeTotalLabourHirePaygwAmount { get; set; }
        public virtual double? PayeeOtherSpecifiedGrossPayments { get; set; }
        public virtual double? PayeeTotalOtherSpecifiedPaymentsPaygwAmount { get; set; }
        public virtual double? PayeeJpdaForeignEmploymentIncomeGrossAmount { get; set; }
        public virtual double? PayeeJpdaForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public virtual double? PayeeTotalFeiJpdaPaygwAmount { get; set; }
        public virtual double? PayeeWorkingHolidayMakerGrossPayment { get; set; }
        public virtual double? PayeeWorkingHolidayMakerPaygwAmount { get; set; }
        public virtual double? PayeeGrossPaymentsForeignEmployment { get; set; }
        public virtual double? PayeeForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public virtual double? PayeeTotalFeiPaygwAmount { get; set; }
        public virtual string PayeeLumpSumPaymentAType { get; set; }
        public virtual double? PayeeLumpSumPaymentA { get; set; }
        public virtual double? PayeeLumpSumPaymentB { get; set; }
        public virtual double? PayeeLumpSumPaymentD { get; set; }
        public virtual double? PayeeLumpSumPaymentE { get; set; }
        public virtual double? SuperGuaranteeAmount { get; set; }
        public virtual double? OteAmount { get; set; }
        public virtual double? ReportableEmployerSuperContribution { get; set; }
        public virtual double? PayeeRfbTaxableAmount { get; set; }
        public virtual double? PayeeRfbExemptAmount { get; set; }
        public virtual string TfndPayeeEmploymentTypeCode { get; set; }
        public virtual string TfndPayeeResidencyStatus { get; set; }
        public virtual bool? TfndPayeeTaxFreeThresholdClaimed { get; set; }
        public virtual bool? PayeeHelpIndicator { get; set; }
        public virtual bool? PayeeTradeSupportLoanIndicator { get; set; }
        public virtual bool? PayeeStudentLoanIndicator { get; set; }
        public virtual bool? PayeeSeniorAustralianTaxOffsetClaimed { get; set; }
        public virtual double? PayeeTaxOffsetVariationAmount { get; set; }
        public virtual string PayeeDeclarerIdentifier { get; set; }
        public virtual DateTime? PayeeDeclarationDate { get; set; }
        public virtual bool? PayeeDeclarationAcceptanceIndicator { get; set; }
    }
    /// <summary>
    /// 0003 allowance line with the same members as PayEvnt0002EmpAllowanceItem, linked to a payee
    /// only by the PayEvntEmpID value.
    /// </summary>
    class PayEvnt0003EmpAllowanceItem
    {
        public PayEvnt0003EmpAllowanceItem() { }
        public virtual int idPayEvntEmpAllowanceItem { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string AllowanceType { get; set; }
        public virtual string OtherAllowanceType { get; set; }
        public virtual double? PayeeAllowanceAmount { get; set; }
    }
    /// <summary>
    /// 0003 deduction line with the same members as the 0002 deduction item.
    /// </summary>
    class PayEvnt0003EmpDeductionItem
    {
        public PayEvnt0003EmpDeductionItem() { }
        public virtual int idPayEvntEmpDeductionItem { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string DeductionType { get; set; }
        public virtual double? PayeeDeductionAmount { get; set; }
    }
    /// <summary>
    /// 0003 Etp entry with the same members as the 0002 Etp entry.
    /// </summary>
    class PayEvnt0003EmpEtp
    {
        public PayEvnt0003EmpEtp() { }
        public virtual int idPayEvntEmpEtp { get; set; }
        public virtual int PayEvntEmpID { get; set; }
        public virtual string EtpCode { get; set; }
        public virtual DateTime? PayeeEtpPaymentDate { get; set; }
        public virtual double? PayeeTerminationPaymentTaxFreeComponent { get; set; }
        public virtual double? PayeeTerminationPaymentTaxableComponent { get; set; }
        public virtual double? PayeeTotalEtpPaygwAmount { get; set; }

    }
    /// <summary>
    /// Public record of a pending employee change. Most properties carry a trailing comment naming
    /// an EMPLOYEE column of the same name. Money and rate values here are decimal? rather than
    /// double?.
    /// </summary>
    public class StagedEmployee
    {
        /// <summary>
        /// After construction APIChangedByMeridian is false and ChangeType is 0, while all other
        /// members are null.
        /// </summary>
        public StagedEmployee() { }
        public virtual int idStagedEmployee { get; set; }
        /// <summary>
        /// ChangeType is a plain int whose meanings are not defined in this type; it reads 0 until
        /// set.
        /// </summary>
        public virtual int ChangeType { get; set; }


// Personal details
        public virtual string EmpCode { get;set;}                   //	EMPLOYEE.EmpCode
        /// <summary>
        /// Residential address fields follow here, with the postal address held in a separate set
        /// below.
        /// </summary>
        public virtual string Title { get; set; }                   //	EMPLOYEE.Title
        public virtual string FirstName { get; set; }               //	EMPLOYEE.FirstName
        public virtual string Surname { get; set; }                 //	EMPLOYEE.Surname
        public virtual string Gender { get; set; }                  //	EMPLOYEE.Gender
        public virtual string MaritalStatus { get; set; }           //	EMPLOYEE.MaritalStatus
        public virtual DateTime? DateOfBirth { get; set; }          //	EMPLOYEE.DateOfBirth
        public virtual string Address1 { get; set; }                //	EMPLOYEE.Address1
        public virtual string Address2 { get; set; }                //	EMPLOYEE.Address2
        public virtual string State { get; set; }                   //	EMPLOYEE.State
        public virtual string PostCode { get; set; }                //	EMPLOYEE.PostCode
        public virtual string Country { get; set; }                 //	EMPLOYEE.Country
        // Postal address
        public virtual string PostalAdd1 { get; set; }              //	EMPLOYEE.PostalAdd1
        /// <summary>
        /// The postal fields are kept apart from the residential ones, and nothing here copies one
        /// set into the other.
        /// </summary>
        public virtual string PostalAdd2 { get; set; }              //	EMPLOYEE.PostalAdd2
        public virtual string PostalState { get; set; }             //	EMPLOYEE.PostalState
        public virtual string PostalPostalCode { get; set; }        //	EMPLOYEE.PostalPostalCode
        public virtual string PostalCountry { get; set; }           //	EMPLOYEE.PostalCountry
        public virtual string Telephone1 { get; set; }              //	EMPLOYEE.Telephone1
        public virtual string Telephone2 { get; set; }              //	EMPLOYEE.Telephone2

// Job details
            public virtual DateTime? HiredDate { get; set; }            //	EMPLOYEE.HiredDate
            /// <summary>
            /// Several yes/no style values, such as AusResident, MedicareReduction, HECS and SFSS,
            /// are stored as strings rather than bools, so their accepted values depend on the code
            /// that reads them.
            /// </summary>
            public virtual string TFN { get; set; }                     //	EMPLOYEE.TFN
            public virtual string ABN { get; set; }                     //	EMPLOYEE.ABN
            public virtual string BasisOfPayment { get; set; }          //	EMPLOYEE.BasisOfPayment
            public virtual string AusResident { get; set; }             //	EMPLOYEE.AusResident
            public virtual string MedicareReduction { get; set; }       //	EMPLOYEE.MedicareReduction
            /// <summary>
            /// NumberChildren and ContractHours are int?, so null and 0 stay distinct.
            /// </summary>
            public virtual int? NumberChildren { get; set; }            //	EMPLOYEE.NumberChildren
            public virtual string HECS { get; set; }                    //	EMPLOYEE.HECS
            public virtual string SFSS { get; set; }                    //	EMPLOYEE.SFSS
            public virtual string Location { get; set; }                //	EMPLOYEE.Location
            public virtual string PayPoint { get; set; }                //	EMPLOYEE.PayPoint
            public virtual string PaymentFrequency { get; set; }        //	EMPLOYEE.PaymentFrequency
            public virtual string PayMethod { get; set; }               //	EMPLOYEE.PayMethod
            public virtual string GenerateAutopay { get; set; }         //	EMPLOYEE.GenerateAutopay
            public virtual string EmploymentType { get; set; }          //	EMPLOYEE.EmploymentType
            public virtual int? ContractHours { get; set; }             //	EMPLOYEE.ContractHours
            /// <summary>
            /// MinPayLimit and MaxPayLimit are independent decimal? values; nothing here keeps the
            /// minimum at or below the maximum.
            /// </summary>
            public virtual decimal? MinPayLimit { get; set; }           //	EMPLOYEE.MinPayLimit
            public virtual decimal? MaxPayLimit { get; set; }           //	EMPLOYEE.MaxPayLimit
            public virtual decimal? DateServiceHours { get; set; }      //	EMPLOYEE.DateServiceHours
            public virtual string PayrollCompany { get; set; }          //	EMPLOYEE.PayrollCompany
            public virtual decimal? NormalHours { get; set; }           //	EMPLOYEE.NormalHours
            public virtual string PayClass { get; set; }                //	EMPLOYEE.PayClass
            public virtual string RateIncreaseCode { get; set; }        //	EMPLOYEE.RateIncreaseCode
            public virtual decimal? YearlySalary { get; set; }          //	EMPLOYEE.YearlySalary
            public virtual decimal? AutoPayAmount { get; set; }         //	EMPLOYEE.AutoPayAmount
            /// <summary>
            /// Pay rates are decimal?, so a value like 25.10 is stored exactly, unlike the double
            /// amounts in the pay-event types.
            /// </summary>
            public virtual decimal? NormalRate { get; set; }            //	EMPLOYEE.NormalRate
            public virtual decimal? TimeHalfRate { get; set; }          //	EMPLOYEE.TimeHalfRate
            public virtual decimal? DoubleRate { get; set; }            //	EMPLOYEE.DoubleRate
            public virtual decimal? OtherRate { get; set; }             //	EMPLOYEE.OtherRate
            public virtual decimal? AwardRate { get; set; }             //	EMPLOYEE.AwardRate
            public virtual string DefaultEmail { get; set; }            //	EMPLOYEE.DefaultEmail
            public virtual string AboriginalTorresStrait { get; set; }  //	EMPLOYEE.AboriginalTorresStrait
            public virtual string DefaultCostAccount { get; set; }      //	EMPLOYEE.DefaultCostAccount
            public virtual string JobClassification { get; set; }       //	EMPLOYEE.JobClassification
            public virtual string WorkmansComp { get; set; }            //	EMPLOYEE.WorkmansComp
            public virtual string WorkPlanner { get; set; }             //	EMPLOYEE.WorkPlanner
            /// <summary>
            /// TerminationDate and TerminationReason are set independently, so either may be
            /// present without the other.
            /// </summary>
            public virtual DateTime? TerminationDate { get; set; }      //	EMPLOYEE.TerminationDate
            public virtual string TerminationReason { get; set; }       //	EMPLOYEE.TerminationReason
            public virtual int? Source { get; set; }                    //	EMPLOYEE.Source
            /// <summary>
            /// Creation and implementation times come as separate timestamp and date pairs, all
            /// nullable.
            /// </summary>
            public virtual DateTime? CreateTimeStamp { get; set; }      //	EMPLOYEE.CreateTimeStamp
            public virtual DateTime? ImplementTimeStamp { get; set; }   //	EMPLOYEE.ImplementTimeStamp
            public virtual DateTime? SuppressDate { get; set; }         //	EMPLOYEE.SuppressDate
            public virtual DateTime? ImplementDate { get; set; }        //	EMPLOYEE.ImplementDate
            /// <summary>
            /// The NZ fields follow the same pattern: strings for flags and codes, and decimal? for
            /// the rate.
            /// </summary>
            public virtual string NZStudentLoan { get; set; }           //	EMPLOYEE.NZStudentLoan
            public virtual string NZSpecifySLRate { get; set; }         //	EMPLOYEE.NZSpecifySLRate
            public virtual decimal? NZStudentLoanTaxRate { get; set; }  //	EMPLOYEE.NZStudentLoanTaxRate
            public virtual string NZExcludeFromEMS { get; set; }        //	EMPLOYEE.NZExcludeFromEMS
            public virtual string NZWithholdingTax { get; set; }        //	EMPLOYEE.NZWithholdingTax
            public virtual string IRDEmployeeName { get; set; }         //	EMPLOYEE.IRDEmployeeName

// User defined
            public virtual string UserDefinedValuesXML { get; set; }            //	EMPLOYEE.UserDefinedValuesXML
            /// <summary>
            /// UserDefinedValuesXML is held as raw text, and nothing in this type parses or
            /// validates it.
            /// </summary>
            public virtual DateTime? TFNDateSigned { get; set; }                //	EMPLOYEE.TFNDateSigned
            public virtual string TFNForSuper { get; set; }                     //	EMPLOYEE.TFNForSuper
            public virtual string TaxScaleCode { get; set; }                    //	EMPLOYEE.TaxScaleCode
            /// <summary>
            /// SpecifyTaxRate and TotalRebates are decimal?, while their related switches, such as
            /// FamilyTaxBenefit and OtherRebates, are strings.
            /// </summary>
            public virtual decimal? SpecifyTaxRate { get; set; }                //	EMPLOYEE.SpecifyTaxRate
            public virtual string FamilyTaxBenefit { get; set; }                //	EMPLOYEE.FamilyTaxBenefit
            public virtual string OtherRebates { get; set; }                    //	EMPLOYEE.OtherRebates
            public virtual decimal? TotalRebates { get; set; }                  //	EMPLOYEE.TotalRebates
            public virtual string DailyTaxing { get; set; }                     //	EMPLOYEE.DailyTaxing
            public virtual DateTime? VariationDate { get; set; }                //	EMPLOYEE.VariationDate
            public virtual decimal? ReportFringeBenefit { get; set; }           //	EMPLOYEE.ReportFringeBenefit
            public virtual decimal? OtherIncome { get; set; }                   //	EMPLOYEE.OtherIncome
            public virtual decimal? NonCashBenefit { get; set; }                //	EMPLOYEE.NonCashBenefit
            public virtual string PaymentType { get; set; }                     //	EMPLOYEE.PaymentType
            public virtual string EarningsType { get; set; }                    //	EMPLOYEE.EarningsType
            public virtual string ContractHoursCode { get; set; }               //	EMPLOYEE.ContractHoursCode
            public virtual DateTime? EffectiveDate { get; set; }                //	EMPLOYEE.EffectiveDate
            public virtual string AutopayType { get; set; }                     //	EMPLOYEE.AutopayType
            public virtual string ChangeReason { get; set; }                    //	EMPLOYEE.ChangeReason
            public virtual string WorkPattern { get; set; }                     //	EMPLOYEE.WorkPattern
            /// <summary>
            /// WorkPatternCycleStartDay is an int? whose range is not constrained here.
            /// </summary>
            public virtual int? WorkPatternCycleStartDay { get; set; }          //	EMPLOYEE.WorkPatternCycleStartDay
            public virtual DateTime? WorkPatternEffectiveFrom { get; set; }     //	EMPLOYEE.WorkPatternEffectiveFrom
            public virtual string AwardCode { get; set; }                       //	EMPLOYEE.AwardCode
            public virtual string AwardClassification { get; set; }             //	EMPLOYEE.AwardClassification
            public virtual string AwardCategory { get; set; }                   //	EMPLOYEE.AwardCategory
            public virtual string AwardConditionGroup { get; set; }             //	EMPLOYEE.AwardConditionGroup
            /// <summary>
            /// AwardUseThisRate, EmpAwardNormalHours and EmpAwardYearlySalary sit beside the
            /// non-award NormalRate, NormalHours and YearlySalary, and nothing here relates the two
            /// groups.
            /// </summary>
            public virtual decimal? AwardUseThisRate { get; set; }              //	EMPLOYEE.AwardUseThisRate
            public virtual decimal? EmpAwardNormalHours { get; set; }           //	EMPLOYEE.EmpAwardNormalHours
            public virtual decimal? EmpAwardYearlySalary { get; set; }          //	EMPLOYEE.EmpAwardYearlySalary

// API driven changes
            public virtual int? APIUserId { get; set; }                     //	Employee changed via API.  ID of user.
            /// <summary>
            /// The API fields describe who made a change. Being nullable or strings, they remain
            /// null for records that did not come through the API.
            /// </summary>
            public virtual string APIUserDescription { get; set; }          //	Employee changed via API.  name of user.
            public virtual string APIUserTypeName { get; set; }             //	Employee changed via API.  type/description of user.
            /// <summary>
            /// This is a non-nullable bool, so it defaults to false, which its own comment reads as
            /// "changed via Connector". A new record therefore reports that origin until the
            /// property is set.
            /// </summary>
            public virtual bool APIChangedByMeridian { get; set; }          //	True - Employee changed via API by Program API.  False - Changed via Connector (or even EX10).
            /// <summary>
            /// A rejected record is marked by a timestamp together with an error message; both are
            /// null while the record is not rejected.
            /// </summary>
            public virtual DateTime? APIRejectedTimeStamp { get; set; }     //	TimeStamp of when this record was rejected.
            public virtual string APIErrorMessage { get; set; }             //	Reason why this record was rejected.
            /// <summary>
            /// This holds the ID of a newly created employee and stays null when no new employee
            /// was created.
            /// </summary>
            public virtual int? APIChangeEmployeeID { get; set; }           //	ID of new employees which has been created

// 2022 NEW
            public virtual string MiddleName { get; set; }
            /// <summary>
            /// These later properties carry no EMPLOYEE column comment.
            /// </summary>
            public virtual string PreferredName { get; set; }
            public virtual string PersonalEmail { get; set; }
            public virtual string BasisOfEmployment { get; set; }
            public virtual string TFNPreviousSurname { get; set; }
            public virtual string ReportingTo { get; set; }
            /// <summary>
            /// The TFN and ABN declaration flags here are bool?, unlike the string flags earlier in
            /// the class, so yes/no values appear in two forms within one record.
            /// </summary>
            public virtual bool? TFNTaxFree { get; set; }
            public virtual bool? TFNTaxOffset { get; set; }
            public virtual bool? TFNPensioner { get; set; }
            public virtual bool? TFNEmployeeDeclaration { get; set; }
            public virtual bool? ABNPayeeDeclaration { get; set; }
            public virtual string ReferenceNumber { get; set; }
            public virtual bool? ATOConsent { get; set; }
            public virtual string Comment { get; set; }
            public virtual bool? OnBoarding { get; set; }
            public virtual bool? WorkHoliday { get; set; }
            public virtual string Stp2IncomeType { get; set; }
            public virtual string Stp2Country { get; set; }
            /// <summary>
            /// IsAnnualisedSalary and AnnualisedAnniversaryDate are stored independently; a date
            /// may be set while the flag is false or null.
            /// </summary>
            public virtual bool? IsAnnualisedSalary { get; set; }
            public virtual DateTime? AnnualisedAnniversaryDate { get; set; }

    }
}
