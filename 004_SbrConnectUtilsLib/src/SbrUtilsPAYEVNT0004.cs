/*
 * Builds the two serializable payloads of a payroll event from view models: an employer-level
 * PAYEVNT0004 object and a per-payee PAYEVNTEMP0004 object, plus a helper that turns either into
 * an XML string. Both builders round money to two decimals and write the rounded values back into
 * the caller's views before copying them, so the views change as a side effect. Blank strings
 * become null, empty input lists become null collections, and nullable amounts are paired with
 * XmlSerializer "Specified" flags, so absent data is left out of the XML rather than written
 * empty. The builders share only the small private helpers. Callers build an object first and then
 * pass it to SerializeToString.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Text.RegularExpressions;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;

namespace SbrConnectUtilsLib
{
    /// <summary>
    /// Stateless helpers. Every method is static and keeps no fields, so calls need no set-up and
    /// can run in any order.
    /// </summary>
    public static class SbrUtilsPAYEVNT0004
    {
        #region Utilities

        /// <summary>
        /// Keeps only the characters in a fixed set (ASCII letters, digits, space and the listed
        /// punctuation) and drops the rest. For example "Café\tRd" becomes "CafRd", because the é
        /// and the tab are not in the set. Null or empty input is returned unchanged, so a missing
        /// address line stays null.
        /// </summary>
        public static string StripIllegalChars(string input)
        {
            if (!string.IsNullOrEmpty(input))
            {
                // One bracketed character class, so each one-character string either matches or
                // doesn't. The doubled "" is how a double quote is written inside a verbatim
                // string, and the backslashes escape characters that have meaning inside a class.
                var patternMatch = @"[0-9a-zA-Z \.,\?!\(\):;'\|\-_=\\/@#$%\*=&""\[\]|~ `]";

                var result = string.Empty;

                foreach (var symbol in input)
                {
                    // Tests each character on its own as a one-character string. Kept characters
                    // are appended in their original order.
                    result += Regex.IsMatch(symbol.ToString(), patternMatch, RegexOptions.CultureInvariant) ? symbol.ToString() : "";
                }

                return result;
            }

            // Only null or "" reach here. A whitespace-only string goes through the loop instead
            // and keeps its spaces.
            return input;
        }

        /// <summary>
        /// True for null, empty or all-whitespace strings. The builders use it to turn blank text
        /// into null, or into "" for the state code.
        /// </summary>
        private static bool inoe(string str)
        {
            return string.IsNullOrWhiteSpace(str);
        }

        /// <summary>
        /// Counts a value as present only when it is non-null and non-zero, so both null and 0 give
        /// false.
        /// </summary>
        private static bool hasval(decimal? dec)
        {
            return dec.HasValue && dec.Value != 0;
        }

        /// <summary>
        /// Rounds to two decimal places and passes null through. Math.Round on a decimal defaults
        /// to round-half-to-even, so 2.345 becomes 2.34 and 2.355 becomes 2.36.
        /// </summary>
        private static decimal? Rounding(decimal? dec)
        {
            return dec.HasValue ? Math.Round(dec.Value, 2) : (decimal?)null;
        }

        #endregion

        /// <summary>
        /// Serializes value as the given type to an indented XML string with no XML declaration, so
        /// the output starts at the root element. The caller's namespace set decides which prefixes
        /// are declared on the root.
        /// </summary>
        public static string SerializeToString(Type type, object value, XmlSerializerNamespaces ns)
        {
            // The type argument, not value's own type, decides the element mapping, so value must
            // be an instance of that type.
            var xmlSerializer = new XmlSerializer(type);
            var settings = new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true };
            using (var stringWriter = new StringWriter())
            using (var writer = XmlWriter.Create(stringWriter, settings))
            {
                // Writes through the XmlWriter so the indent and no-declaration settings apply.
                // The text is then read from the underlying StringWriter.
                xmlSerializer.Serialize(writer, value, ns);
                return stringWriter.ToString();
            }
        }

        /// <summary>
        /// Builds the employer-level object. When isUpdate is true, the payer's PAYGW and gross
        /// totals are left out by setting IncomeTaxAndRemuneration to null. The four payer and
        /// child-support totals are rounded in place on payEvntView.
        /// </summary>
        public static PAYEVNT0004 GeneratePayEvntPayloadDb(PayEvnt0004View payEvntView, bool isUpdate)
        {
            var payEvnt = new PAYEVNT0004();

            // Rounding is written back into the view before it is read below, so the payload and
            // the caller's view both end up with 2-decimal totals.
            payEvntView.PayerTotalPaygwAmount = Rounding(payEvntView.PayerTotalPaygwAmount);
            payEvntView.PayerTotalGrossPaymentsAmount = Rounding(payEvntView.PayerTotalGrossPaymentsAmount);
            payEvntView.ChildSupportTotalGarnisheeAmount = Rounding(payEvntView.ChildSupportTotalGarnisheeAmount);
            payEvntView.ChildSupportTotalDeductionsAmount = Rounding(payEvntView.ChildSupportTotalDeductionsAmount);

            // Payer identity, contact, payroll header and declaration. Spaces are removed from ABN
            // and WPN, so "12 345 678 901" becomes "12345678901". Blank identifiers become null
            // and are left out. The run timestamp goes through DateTime.ToUniversalTime, which
            // shifts Local and Unspecified kinds by the machine's offset and leaves Utc unchanged.
            // A null total inside IncomeTaxAndRemuneration is sent as 0.
            payEvnt.Rp = new Rp
            {
                SoftwareInformationBusinessManagementSystemId = payEvntView.BmsId,
                AustralianBusinessNumberId = inoe(payEvntView.PayerAbn) ? null : payEvntView.PayerAbn.Replace(" ", ""),
                WithholdingPayerNumberId = inoe(payEvntView.PayerWpn) ? null : payEvntView.PayerWpn.Replace(" ", ""),
                PreviousSoftwareInformationBusinessManagementSystemId = inoe(payEvntView.PreviousBmsId) ? null : payEvntView.PreviousBmsId,
                OrganisationDetailsOrganisationBranchC = payEvntView.PayerBranchCode.ToString(),
                OrganisationName = new OrganisationName { DetailsOrganisationalNameT = payEvntView.PayerOrganisationName, PersonUnstructuredNameFullNameT = payEvntView.PayerContactName },
                ElectronicContact = new WebApiViewModels.SbrViewModels.Ato.PayEvnt0004.ElectronicContact { ElectronicMailAddressT = payEvntView.PayerEmailAddress, TelephoneMinimalN = payEvntView.PayerBusinessHoursPhoneNumber },
                AddressDetailsPostal = new AddressDetailsPostal { PostcodeT = payEvntView.PayerPostcode, CountryC = payEvntView.PayerCountryCode },
                Payroll = new Payroll
                {
                    PaymentRecordTransactionD = payEvntView.PayUpdateDate,
                    InteractionRecordCt = payEvntView.PayeeRecordCount,
                    MessageTimestampGenerationDt = payEvntView.RunDateTimeStamp.ToUniversalTime(),
                    InteractionTransactionId = payEvntView.SubmissionId,
                    AmendmentI = payEvntView.FullFileReplacementIndicator,
                    IncomeTaxAndRemuneration = isUpdate ? null : new IncomeTaxAndRemuneration
                    {
                        PayAsYouGoWithholdingTaxWithheldA = payEvntView.PayerTotalPaygwAmount ?? 0,
                        TotalGrossPaymentsWithholdingA = payEvntView.PayerTotalGrossPaymentsAmount ?? 0
                    }
                },
                Declaration = new Declaration
                {
                    SignatoryIdentifierT = payEvntView.RpPayerDeclarerIdentifier,
                    SignatureD = payEvntView.RpPayerDeclarationDate,
                    StatementAcceptedI = payEvntView.RpPayerDeclarationAcceptanceIndicator
                }
            };

            // The whole registered-agent block is null, and so omitted, whenever the agent ABN is
            // blank. Inside the block the ABN test therefore always yields the space-stripped ABN.
            // The agent number is tested on its own and may still be null.
            payEvnt.Int = inoe(payEvntView.IntRegisteredAgentAbn) ? null : new Int
            {
                AustralianBusinessNumberId = inoe(payEvntView.IntRegisteredAgentAbn) ? null : payEvntView.IntRegisteredAgentAbn.Replace(" ", ""),
                TaxAgentNumberId = inoe(payEvntView.IntRegisteredAgentNumber) ? null : payEvntView.IntRegisteredAgentNumber.Replace(" ", ""),
                PersonUnstructuredNameFullNameT = payEvntView.IntRegisteredAgentContactName,
                ElectronicContact = new WebApiViewModels.SbrViewModels.Ato.PayEvnt0004.ElectronicContact { ElectronicMailAddressT = payEvntView.IntRegisteredAgentEmailAddress, TelephoneMinimalN = payEvntView.IntRegisteredAgentBusinessHoursPhoneNumber },
                Declaration = new Declaration { SignatoryIdentifierT = payEvntView.IntRegisteredAgentDeclarerIdentifier, SignatureD = payEvntView.IntRegisteredAgentDeclarationDate, StatementAcceptedI = payEvntView.IntRegisteredAgentDeclarationAcceptanceIndicator }
            };

            return payEvnt;
        }

        /// <summary>
        /// Builds one payee's object. The four list arguments, and the five sub-lists of each
        /// income-stream item, are read through Count and foreach, so none of them may be null.
        /// Empty lists give null collections. Every amount that is rounded here is also written
        /// back into its view.
        /// </summary>
        public static PAYEVNTEMP0004 GeneratePayEvntEmpPayloadDb(PayEvnt0004EmpView payEvntEmpView,
            List<PayEvnt0004EmpDeductionItemView> payEvnt0004EmpDeductionItemList,
            List<PayEvnt0004EmpRfbView> payEvnt0004EmpRfbList,
            List<PayEvnt0004EmpSuperEntitlementYtdView> payEvnt0004EmpSuperEntitlementYtdList,
            List<PayEvnt0004EmpIncomeStreamItem> payEvnt0004EmpIncomeStreamList)
        {
            var payEvntEmp = new PAYEVNTEMP0004();

            payEvntEmp.Payee = new Payee();
            // TFN and contractor ABN lose their spaces, and become null when blank. The payroll ID
            // is copied as given. A blank previous payroll ID becomes null.
            payEvntEmp.Payee.Identifiers = new Identifiers { TaxFileNumberId = inoe(payEvntEmpView.PayeeTFN) ? null : payEvntEmpView.PayeeTFN.Replace(" ", ""), AustralianBusinessNumberId = inoe(payEvntEmpView.ContractorABN) ? null : payEvntEmpView.ContractorABN.Replace(" ", ""), EmploymentPayrollNumberId = payEvntEmpView.PayeePayrollID, PreviousPayrollIDEmploymentPayrollNumberId = inoe(payEvntEmpView.PayeePreviousPayrollID) ? null : payEvntEmpView.PayeePreviousPayrollID };
            payEvntEmp.Payee.PersonNameDetails = new PersonNameDetails { FamilyNameT = payEvntEmpView.PayeeFamilyName, GivenNameT = payEvntEmpView.PayeeFirstName, OtherGivenNameT = payEvntEmpView.PayeeOtherName };
            // The birth block is created only when at least one part is positive. Each part then
            // gets its own Specified flag, so day 0, month 5, year 1980 writes only month and
            // year.
            if (payEvntEmpView.PayeeDayofBirth > 0 || payEvntEmpView.PayeeMonthofBirth > 0 || payEvntEmpView.PayeeYearofBirth > 0)
            {
                payEvntEmp.Payee.PersonDemographicDetailsBirth = new PersonDemographicDetailsBirth();
                if (payEvntEmpView.PayeeDayofBirth > 0)
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.Dm = payEvntEmpView.PayeeDayofBirth;
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.DmSpecified = true;
                }
                else
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.DmSpecified = false;
                }
                if (payEvntEmpView.PayeeMonthofBirth > 0)
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.M = payEvntEmpView.PayeeMonthofBirth;
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.MSpecified = true;
                }
                else
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.MSpecified = false;
                }
                if (payEvntEmpView.PayeeYearofBirth > 0)
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.Y = payEvntEmpView.PayeeYearofBirth;
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.YSpecified = true;
                }
                else
                {
                    payEvntEmp.Payee.PersonDemographicDetailsBirth.YSpecified = false;
                }
            }
            // Address lines and locality pass through StripIllegalChars. A blank state or "OTH"
            // becomes "", not null, so that property is still set. A blank postcode or "9999"
            // becomes null and is left out.
            payEvntEmp.Payee.AddressDetails = new WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp.AddressDetails { Line1T = StripIllegalChars(payEvntEmpView.PayeeAddressLine1), Line2T = StripIllegalChars(payEvntEmpView.PayeeAddressLine2), LocalityNameT = StripIllegalChars(payEvntEmpView.PayeeSuburbOrTown), StateOrTerritoryC = inoe(payEvntEmpView.PayeeStateOrTerritory) || payEvntEmpView.PayeeStateOrTerritory == "OTH" ? "" : payEvntEmpView.PayeeStateOrTerritory, PostcodeT = inoe(payEvntEmpView.PayeePostcode) || payEvntEmpView.PayeePostcode == "9999" ? null : payEvntEmpView.PayeePostcode, CountryC = payEvntEmpView.PayeeCountryCode };
            // Contact details are left out only when both email and phone are blank. If either is
            // present, both values are copied as given.
            payEvntEmp.Payee.ElectronicContact = inoe(payEvntEmpView.PayeeEmailAddress) && inoe(payEvntEmpView.PayeePhoneNumber) ? null : new WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp.ElectronicContact { ElectronicMailAddressT = payEvntEmpView.PayeeEmailAddress, TelephoneMinimalN = payEvntEmpView.PayeePhoneNumber };
            // Blank codes become null. The start date and tax offset carry Specified flags tied to
            // whether they have a value, so a null is omitted while a zero offset is still
            // written.
            payEvntEmp.Payee.EmployerConditions = new EmployerConditions
            {
                EmploymentStartD = payEvntEmpView.PayeeCommencementDate,
                EmploymentStartDSpecified = payEvntEmpView.PayeeCommencementDate.HasValue,
                PaymentBasisC = inoe(payEvntEmpView.EmploymentBasisCode) ? null : payEvntEmpView.EmploymentBasisCode,
                CessationTypeC = inoe(payEvntEmpView.CessationTypeCode) ? null : payEvntEmpView.CessationTypeCode,
                TaxTreatmentC = inoe(payEvntEmpView.TaxTreatmentCode) ? null : payEvntEmpView.TaxTreatmentCode,
                TaxOffsetClaimTotalA = payEvntEmpView.TaxOffsetAmount != null ? payEvntEmpView.TaxOffsetAmount : (decimal?)null,
                TaxOffsetClaimTotalASpecified = payEvntEmpView.TaxOffsetAmount != null
            };
            // An end date is written only when it is later than 1 January 1901, so default or
            // placeholder dates are dropped. The string is parsed with the current culture, but
            // "01/01/1901" reads the same whichever of day or month comes first.
            if (payEvntEmpView.PayeeCessationDate != null && payEvntEmpView.PayeeCessationDate > DateTime.Parse("01/01/1901"))
            {
                payEvntEmp.Payee.EmployerConditions.EmploymentEndD = payEvntEmpView.PayeeCessationDate.Value;
                payEvntEmp.Payee.EmployerConditions.EmploymentEndDSpecified = true;
            }

            // RemunerationFinalI is copied straight from FinalEventIndicator. The four collections
            // are attached further down, after this object exists.
            payEvntEmp.Payee.PayrollPeriod = new PayrollPeriod
            {
                StartD = payEvntEmpView.PeriodStartDate,
                EndD = payEvntEmpView.PeriodEndDate,
                RemunerationPayrollEventFinalI = payEvntEmpView.FinalEventIndicator
            };

            // ** p1 income stream level
            var remunerationList = payEvnt0004EmpIncomeStreamList.Count < 1 ? null : new Remuneration[payEvnt0004EmpIncomeStreamList.Count];
            // Next free slot in remunerationList. When the income-stream list is empty the array
            // is null, but the loop never runs, so it is never indexed.
            var idx = 0;
            // One Remuneration per income stream, in input order. Each holds its own leave,
            // allowance, salary sacrifice, lump sum and termination payment arrays.
            foreach (var payEvnt0004EmpIncomeStreamItem in payEvnt0004EmpIncomeStreamList)
            {
                // Only these four stream amounts are rounded. Overtime, bonuses, directors' fees
                // and CDEP are copied below exactly as given.
                payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.PaygwAmount = Rounding(payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.PaygwAmount);
                payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount = Rounding(payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount);
                payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount = Rounding(payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount);
                payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.GrossAmount = Rounding(payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.GrossAmount);

                #region PaidLeave
                // ** p4 paid leave
                var paidLeaveList = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpPaidLeaveViewList.Count < 1 ? null : new PaidLeave[payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpPaidLeaveViewList.Count];
                // count is shared by the five sub-collections and reset to 0 before each one, so
                // each array fills from index 0.
                var count = 0;
                foreach (var payEvnt0004EmpPaidLeaveView in payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpPaidLeaveViewList)
                {
                    // These amounts are non-nullable, so Math.Round is used directly and the
                    // rounded value is stored back on the view.
                    payEvnt0004EmpPaidLeaveView.PaidLeavePaymentAmount = Math.Round(payEvnt0004EmpPaidLeaveView.PaidLeavePaymentAmount, 2);
                    paidLeaveList[count++] = new PaidLeave { TypeC = payEvnt0004EmpPaidLeaveView.PaidLeaveTypeCode, PaymentA = payEvnt0004EmpPaidLeaveView.PaidLeavePaymentAmount };
                }
                #endregion

                #region Allowance
                // ** p5 allowance
                count = 0;
                // Allowances copy the type code, the free-text "other" description and the rounded
                // amount.
                var allowanceList = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpAllowanceItemViewList.Count < 1 ? null : new Allowance[payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpAllowanceItemViewList.Count];
                foreach (var payEvnt0004EmpAllowanceItemView in payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpAllowanceItemViewList)
                {
                    payEvnt0004EmpAllowanceItemView.PayeeAllowanceAmount = Math.Round(payEvnt0004EmpAllowanceItemView.PayeeAllowanceAmount, 2);
                    allowanceList[count++] = new Allowance { TypeC = payEvnt0004EmpAllowanceItemView.AllowanceTypeCode, OtherAllowanceTypeDe = payEvnt0004EmpAllowanceItemView.OtherAllowanceTypeDescription, EmploymentAllowancesA = payEvnt0004EmpAllowanceItemView.PayeeAllowanceAmount };
                }
                #endregion

                #region SalarySacrifice
                // ** p6 salary sacrifice
                count = 0;
                // Salary sacrifice entries copy the type code and the rounded amount.
                var salarySacrificeList = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpSalarySacrificeViewList.Count < 1 ? null : new SalarySacrifice[payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpSalarySacrificeViewList.Count];
                foreach (var payEvnt0004EmpSalarySacrificeView in payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpSalarySacrificeViewList)
                {
                    payEvnt0004EmpSalarySacrificeView.SalarySacrificeAmount = Math.Round(payEvnt0004EmpSalarySacrificeView.SalarySacrificeAmount, 2);
                    salarySacrificeList[count++] = new SalarySacrifice { TypeC = payEvnt0004EmpSalarySacrificeView.SalarySacrificeTypeCode, PaymentA = payEvnt0004EmpSalarySacrificeView.SalarySacrificeAmount };
                }
                #endregion

                #region LumpSum
                // ** p7 lump sum
                count = 0;
                // The financial year is optional and is written only when it has a value, through
                // FinancialYSpecified.
                var lumpSumList = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpLumpSumPaymentViewList.Count < 1 ? null : new LumpSum[payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpLumpSumPaymentViewList.Count];
                foreach (var payEvnt0004EmpLumpSumPaymentView in payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpLumpSumPaymentViewList)
                {
                    payEvnt0004EmpLumpSumPaymentView.LumpSumPaymentAmount = Math.Round(payEvnt0004EmpLumpSumPaymentView.LumpSumPaymentAmount, 2);
                    lumpSumList[count++] = new LumpSum { TypeC = payEvnt0004EmpLumpSumPaymentView.LumpSumTypeCode, FinancialY = payEvnt0004EmpLumpSumPaymentView.LumpSumFY, FinancialYSpecified = payEvnt0004EmpLumpSumPaymentView.LumpSumFY.HasValue, PaymentsA = payEvnt0004EmpLumpSumPaymentView.LumpSumPaymentAmount };
                }
                #endregion

                #region EmploymentTerminationPayment
                // ** p8 etp
                count = 0;
                // Termination payments round all three components, and each is written only when
                // non-null. The payment date is read with .Value, so a termination entry without a
                // date throws InvalidOperationException.
                var etpList = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpEtpViewList.Count < 1 ? null : new EmploymentTerminationPayment[payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpEtpViewList.Count];
                foreach (var payEvnt0004EmpEtpView in payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpEtpViewList)
                {
                    payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxableComponent = Rounding(payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxableComponent);
                    payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxFreeComponent = Rounding(payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxFreeComponent);
                    payEvnt0004EmpEtpView.PayeeTotalEtpPaygwAmount = Rounding(payEvnt0004EmpEtpView.PayeeTotalEtpPaygwAmount);

                    etpList[count++] = new EmploymentTerminationPayment
                    {
                        IncomeTaxPayAsYouGoWithholdingTypeC = payEvnt0004EmpEtpView.EtpCode,
                        IncomeD = payEvnt0004EmpEtpView.PayeeEtpPaymentDate.Value,
                        IncomeTaxFreeA = payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxFreeComponent,
                        IncomeTaxFreeASpecified = payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxFreeComponent != null,
                        IncomeTaxableA = payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxableComponent,
                        IncomeTaxableASpecified = payEvnt0004EmpEtpView.PayeeTerminationPaymentTaxableComponent != null,
                        IncomePayAsYouGoWithholdingA = payEvnt0004EmpEtpView.PayeeTotalEtpPaygwAmount,
                        IncomePayAsYouGoWithholdingASpecified = payEvnt0004EmpEtpView.PayeeTotalEtpPaygwAmount != null
                    };
                }
                #endregion
                // Each nullable amount is paired with a Specified flag, so null leaves the element
                // out and 0 is still written. For example, GrossAmount null omits the gross
                // amount, while 0.00 sends it. A blank country code becomes null. Sub-collections
                // that were empty arrive here as null and are left out.
                remunerationList[idx++] = new Remuneration
                {
                    IncomeStreamTypeC = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.IncomeStreamTypeCode,
                    AddressDetailsCountryC = inoe(payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.CountryCode) ? null : payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.CountryCode,
                    IncomeTaxPayAsYouGoWithholdingTaxWithheldA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.PaygwAmount,
                    IncomeTaxPayAsYouGoWithholdingTaxWithheldASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.PaygwAmount != null,
                    IncomeTaxForeignWithholdingA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount,
                    IncomeTaxForeignWithholdingASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount != null,
                    IndividualNonBusinessExemptForeignEmploymentIncomeA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount,
                    IndividualNonBusinessExemptForeignEmploymentIncomeASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount != null,
                    GrossA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.GrossAmount,
                    GrossASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.GrossAmount != null,
                    OvertimePaymentA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.OvertimeAmount,
                    OvertimePaymentASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.OvertimeAmount != null,
                    GrossBonusesAndCommissionsA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.BonusesAndCommissionsAmount,
                    GrossBonusesAndCommissionsASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.BonusesAndCommissionsAmount != null,
                    GrossDirectorsFeesA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.DirectorsFeesAmount,
                    GrossDirectorsFeesASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.DirectorsFeesAmount != null,
                    IndividualNonBusinessCommunityDevelopmentEmploymentProjectA = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.CdepAmount,
                    IndividualNonBusinessCommunityDevelopmentEmploymentProjectASpecified = payEvnt0004EmpIncomeStreamItem.PayEvnt0004EmpIncomeStreamView.CdepAmount != null,
                    PaidLeaveCollection = paidLeaveList,
                    AllowanceCollection = allowanceList,
                    SalarySacrificeCollection = salarySacrificeList,
                    LumpSumCollection = lumpSumList,
                    EmploymentTerminationPaymentCollection = etpList
                };
            }
            // Attached only after every stream is built. It stays null when there were no income
            // streams.
            payEvntEmp.Payee.PayrollPeriod.RemunerationCollection = remunerationList;
            // ** p2 deduction
            var count2 = 0;
            // Deductions are payee-level, not per stream: each gets a type and a rounded amount.
            // count2 is the shared index and is reset to 0 before the later lists.
            var deductionList = payEvnt0004EmpDeductionItemList.Count < 1 ? null : new Deduction[payEvnt0004EmpDeductionItemList.Count];
            foreach (var payEvnt0004EmpDeductionItemView in payEvnt0004EmpDeductionItemList)
            {
                payEvnt0004EmpDeductionItemView.PayeeDeductionAmount = Math.Round(payEvnt0004EmpDeductionItemView.PayeeDeductionAmount, 2);
                deductionList[count2++] = new Deduction { RemunerationTypeC = payEvnt0004EmpDeductionItemView.DeductionType, RemunerationA = payEvnt0004EmpDeductionItemView.PayeeDeductionAmount };
            }
            payEvntEmp.Payee.PayrollPeriod.DeductionCollection = deductionList;

            // ** p3 super Entitlement
            count2 = 0;
            // Year-to-date super entitlements, each with a type code and a rounded amount. They
            // use a null array when the input list is empty.
            var superEntitlementYtdList = payEvnt0004EmpSuperEntitlementYtdList.Count < 1 ? null : new SuperannuationContribution[payEvnt0004EmpSuperEntitlementYtdList.Count];
            foreach (var payEvnt0004EmpSuperEntitlementYtdView in payEvnt0004EmpSuperEntitlementYtdList)
            {
                payEvnt0004EmpSuperEntitlementYtdView.SuperEntitlementAmount = Math.Round(payEvnt0004EmpSuperEntitlementYtdView.SuperEntitlementAmount, 2);
                superEntitlementYtdList[count2++] = new SuperannuationContribution { EntitlementTypeC = payEvnt0004EmpSuperEntitlementYtdView.SuperEntitlementTypeCode, EmployerContributionsYearToDateA = payEvnt0004EmpSuperEntitlementYtdView.SuperEntitlementAmount };
            }
            payEvntEmp.Payee.PayrollPeriod.SuperannuationContributionCollection = superEntitlementYtdList;

            // ** p9 rfb 
            count2 = 0;
            // Reportable fringe benefits, each with an exemption code and a rounded amount. Empty
            // input gives null, and the collection is left out.
            var rfbList = payEvnt0004EmpRfbList.Count < 1 ? null : new IncomeFringeBenefitsReportable[payEvnt0004EmpRfbList.Count];
            foreach (var payEvnt0004EmpRfbView in payEvnt0004EmpRfbList)
            {
                payEvnt0004EmpRfbView.PayeeRfbAmount = Math.Round(payEvnt0004EmpRfbView.PayeeRfbAmount, 2);
                rfbList[count2++] = new IncomeFringeBenefitsReportable { FringeBenefitsReportableExemptionC = payEvnt0004EmpRfbView.RfbExemptionStatusCode, A = payEvnt0004EmpRfbView.PayeeRfbAmount };
            }
            payEvntEmp.Payee.PayrollPeriod.IncomeFringeBenefitsReportableCollection = rfbList;

            // The payee object is complete. The caller passes it to SerializeToString with the
            // PAYEVNTEMP0004 type to get XML text.
            return payEvntEmp;
        }


    }

}
