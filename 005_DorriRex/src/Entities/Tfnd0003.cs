/*
 * Declares two plain data classes with one property per stored value and no logic. One holds a
 * person's identifier, name, address, tax offset, student loan and signature fields; the other
 * holds a payroll company's identifying, contact and declaration fields. Every property is virtual
 * and each class has an empty public constructor, so a subclass generated at run time can override
 * every accessor. The classes share address and declaration field groups, but with different
 * nullability.
 */
using System;

namespace DorriRex.Entities
{
    /// <summary>
    /// Has no access modifier, so it is internal to its assembly, unlike the public company class
    /// below.
    /// </summary>
    class Tfnd0003TfnDec
    {
        public Tfnd0003TfnDec()
        {
        }

		/// <summary>
		/// Integer key for the record; it reads as 0 until set.
		/// </summary>
		public virtual int idTfnd0003TfnDec
		{
			get;
			set;
		}
		/// <summary>
		/// Links the record to a payroll company by integer id only; it is a plain value, not a
		/// reference to Tfnd0003PayrollCompany.
		/// </summary>
		public virtual int PayrollCompanyID { get; set; }
		public virtual string IdentifiersTaxFileNumberIdentifier { get; set; }
		/// <summary>
		/// Nullable, so a record may carry no exemption code; when present, the code is an integer
		/// rather than text.
		/// </summary>
		public virtual int? IdentificationExemptionDetailsTFNExemptionTypeCode { get; set; }
		/// <summary>
		/// Non-nullable, so an unset birth date reads as DateTime.MinValue.
		/// </summary>
		public virtual DateTime PersonDemographicDetailsBirthDate { get; set; }
		public virtual int IdentifiersEmploymentPayrollNumberIdentifier { get; set; }
		public virtual string PaymentArrangementTerminationCode { get; set; }
		public virtual bool ResidencyTaxPurposesPersonStatusIndicator { get; set; }
		public virtual string PaymentArrangementPaymentBasisCode { get; set; }
		public virtual bool TaxOffsetClaimTaxFreeThresholdIndicator { get; set; }
		/// <summary>
		/// Some indicators are bool? and allow a third, unset state, while others, such as the tax
		/// free threshold flag, default to false.
		/// </summary>
		public virtual bool? TaxOffsetClaimDependantSpouseIndicator { get; set; }
		public virtual bool TaxOffsetClaimSeniorAustraliansTaxOffsetIndicator { get; set; }
		public virtual bool TaxOffsetClaimZoneIndicator { get; set; }
		public virtual bool? TaxOffsetClaimOverseasForcesIndicator { get; set; }
		public virtual bool? TaxOffsetClaimParentSpouseOrInvalidRelativeIndicator { get; set; }
		public virtual bool StudentLoanHigherEducationLoanProgrammeIndicator { get; set; }
		public virtual bool? StudentLoanTradeSupportIndicator { get; set; }
		public virtual bool? StudentLoanStudentStartupLoanIndicator { get; set; }
		public virtual bool? StudentLoanStudentStartupLoanAbstudyIndicator { get; set; }
		public virtual bool StudentLoanStudentFinancialSupplementSchemeIndicator { get; set; }
		/// <summary>
		/// Current and previous names use parallel five-field groups with the same suffixes.
		/// </summary>
		public virtual string CurrentPersonNameDetailsPersonNameTypeCode { get; set; }
		public virtual string CurrentPersonNameDetailsCurrencyCode { get; set; }
		public virtual string CurrentPersonNameDetailsFamilyNameText { get; set; }
		public virtual string CurrentPersonNameDetailsGivenNameText { get; set; }
		public virtual string CurrentPersonNameDetailsOtherGivenNameText { get; set; }
		public virtual string PreviousPersonNameDetailsPersonNameTypeCode { get; set; }
		public virtual string PreviousPersonNameDetailsCurrencyCode { get; set; }
		public virtual string PreviousPersonNameDetailsFamilyNameText { get; set; }
		public virtual string PreviousPersonNameDetailsGivenNameText { get; set; }
		public virtual string PreviousPersonNameDetailsOtherGivenNameText { get; set; }
		/// <summary>
		/// A plain bool here, while the company class uses bool? for the same field.
		/// </summary>
		public virtual bool AddressDetailsOverseasAddressIndicator { get; set; }
		public virtual string AddressDetailsUsageCode { get; set; }
		public virtual string AddressDetailsAttentionToText { get; set; }
		public virtual string AddressDetailsLine1Text { get; set; }
		public virtual string AddressDetailsLine2Text { get; set; }
		public virtual string AddressDetailsLine3Text { get; set; }
		public virtual string AddressDetailsLine4Text { get; set; }
		public virtual string AddressDetailsLocalityNameText { get; set; }
		public virtual string AddressDetailsPostcodeText { get; set; }
		public virtual string AddressDetailsStateOrTerritoryCode { get; set; }
		public virtual string AddressDetailsCountryNameText { get; set; }
		public virtual string AddressDetailsCountryCode { get; set; }
		public virtual string DeclarationStatementTypeCode { get; set; }
		/// <summary>
		/// Held as a string rather than a bool, in both classes.
		/// </summary>
		public virtual string DeclarationStatementAcceptedIndicator { get; set; }
		/// <summary>
		/// Non-nullable here but DateTime? in the company class, so only in this class does an
		/// unset value read as DateTime.MinValue.
		/// </summary>
		public virtual DateTime DeclarationSignatureDate { get; set; }
		public virtual string DeclarationSignatoryIdentifierText { get; set; }
    }

	/// <summary>
	/// Public data class for a payroll company's identifying, name, address, contact and
	/// declaration values.
	/// </summary>
	public class Tfnd0003PayrollCompany
	{
		public Tfnd0003PayrollCompany()
		{
		}
		public virtual int idPayrollCompany { get; set; }
		/// <summary>
		/// Context and the c-prefixed fields are free text strings, including the start and end
		/// dates, which are not parsed or checked here.
		/// </summary>
		public virtual string Context { get; set; }
		public virtual string cIdentifierScheme { get; set; }
		public virtual string cIdentifierValueType { get; set; }
		public virtual string cIdentifierValue { get; set; }
		public virtual string cExplicitMemberDimension { get; set; }
		public virtual string cExplicitMemberValue { get; set; }
		public virtual string cStartDate { get; set; }
		public virtual string cEndDate { get; set; }
		/// <summary>
		/// The branch code is an int?, so zero and unset are distinct.
		/// </summary>
		public virtual int? OrganisationDetailsOrganisationBranchCode { get; set; }
		public virtual string OrganisationNameDetailsOrganisationalNameTypeCode { get; set; }
		public virtual string OrganisationNameDetailsOrganisationalNameText { get; set; }
		public virtual string TradingOrgOrganisationNameDetailsOrganisationalNameTypeCode { get; set; }
		public virtual string TradingOrgOrganisationNameDetailsOrganisationalNameText { get; set; }
		public virtual bool? AddressDetailsOverseasAddressIndicator { get; set; }
		public virtual string AddressDetailsUsageCode { get; set; }
		public virtual string AddressDetailsAttentionToText { get; set; }
		public virtual string AddressDetailsLine1Text { get; set; }
		public virtual string AddressDetailsLine2Text { get; set; }
		public virtual string AddressDetailsLine3Text { get; set; }
		public virtual string AddressDetailsLine4Text { get; set; }
		public virtual string AddressDetailsLocalityNameText { get; set; }
		public virtual string AddressDetailsPostcodeText { get; set; }
		public virtual string AddressDetailsStateOrTerritoryCode { get; set; }
		public virtual string AddressDetailsCountryNameText { get; set; }
		public virtual string AddressDetailsCountryCode { get; set; }
		public virtual string PersonUnstructuredNameUsageCode { get; set; }
		public virtual string PersonUnstructuredNameFullNameText { get; set; }
		/// <summary>
		/// Telephone has a service line code, while facsimile has only usage, area and number
		/// fields.
		/// </summary>
		public virtual string ElectronicContactTelephoneUsageCode { get; set; }
		public virtual string ElectronicContactTelephoneServiceLineCode { get; set; }
		public virtual string ElectronicContactTelephoneAreaCode { get; set; }
		public virtual string ElectronicContactTelephoneMinimalNumber { get; set; }
		public virtual string ElectronicContactFacsimileUsageCode { get; set; }
		public virtual string ElectronicContactFacsimileAreaCode { get; set; }
		public virtual string ElectronicContactFacsimileMinimalNumber { get; set; }
		public virtual string ElectronicContactElectronicMailUsageCode { get; set; }
		public virtual string ElectronicContactElectronicMailAddressText { get; set; }
		public virtual string DeclarationStatementTypeCode { get; set; }
		public virtual string DeclarationStatementAcceptedIndicator { get; set; }
		/// <summary>
		/// Nullable, so a company record can omit the signature date.
		/// </summary>
		public virtual DateTime? DeclarationSignatureDate { get; set; }
		public virtual string DeclarationSignatoryIdentifierText { get; set; }
	}

}
