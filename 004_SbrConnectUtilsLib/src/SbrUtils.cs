/*
 * Builds the two payroll-event payloads, one employer-level summary and one per payee, from view
 * models, and turns any payload into an XML string. Each generator first rounds the view's money
 * amounts to two places and writes them back into the view, so the caller's objects are changed.
 * It then copies fields into the payload tree. Optional groups are left null when all their
 * amounts are missing or zero, and value-type elements get `...Specified` flags, which the
 * XmlSerializer convention uses to decide whether to write them. Postal address lines pass through
 * StripIllegalChars. A caller builds a payload with a generator and then passes it to
 * SerializeToString.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using Evnt = WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using EvntEmp = WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;

namespace SbrConnectUtilsLib
{
    /// <summary>
    /// Stateless helpers; every method works only on its arguments, and the generators change the
    /// view objects they are given.
    /// </summary>
    public static class SbrUtils
    {
        /// <summary>
        /// Keeps only the characters in the permitted set (ASCII letters, digits, space and the
        /// listed punctuation) and drops everything else. Despite the regex variable's name, the
        /// pattern lists what is allowed, not what is banned. Example: "Café\tRd" becomes "CafRd",
        /// because 'é' and the tab are not in the set. A null or empty input is returned unchanged,
        /// so a missing address line stays null.
        /// </summary>
        public static string StripIllegalChars(string input)
        {
            if (!string.IsNullOrEmpty(input))
            {
                // The character class has no anchors or quantifier. It works because each test
                // below runs on a one-character string, so a match means exactly that character is
                // allowed.
                var illegalCharRegexSimple = @"[0-9a-zA-Z \.,\?!\(\):;'\|\-_=\\/@#$%\*=&""\[\]|~ `]";
                var outputTest = "";

                foreach (char c in input)
                {
                    // Each UTF-16 char is tested on its own. Both halves of a surrogate pair fail
                    // the class and are dropped. The output is built by string concatenation, one
                    // char at a time.
                    outputTest += Regex.IsMatch(c.ToString(), illegalCharRegexSimple, RegexOptions.CultureInvariant) ? c.ToString() : "";
                }

                return outputTest;
            }

            // Only null or "" reaches here; a whitespace-only string goes through the loop, and
            // its spaces are kept.
            return input;
        }

        /// <summary>
        /// Builds the employer-level payload from one view. The three payer totals are rounded in
        /// place on the view first. When isUpdate is true, the IncomeTaxAndRemuneration totals
        /// block is left null and the rest of the payload is built the same way. The intermediary
        /// block exists only when an agent ABN is given.
        /// </summary>
        public static PAYEVNT0003 GeneratePayEvntPayloadDb(PayEvnt0003View payEvntView, bool isUpdate)
        {
            var payload = new PAYEVNT0003();
            // Decimal.Round with no mode uses banker's rounding (round half to even). For example,
            // 1234.565 becomes 1234.56 and 1234.575 becomes 1234.58. The rounded value replaces
            // the view's value, so the caller sees it too.
            payEvntView.PayerTotalPaygwAmount = Rounding(payEvntView.PayerTotalPaygwAmount);
            payEvntView.PayerTotalATOGrossPayments = Rounding(payEvntView.PayerTotalATOGrossPayments);
            payEvntView.PayerTotalGrossPayments = Rounding(payEvntView.PayerTotalGrossPayments);

            // The ABN and WPN lose all spaces, so "12 345 678 901" becomes "12345678901"; a null
            // or whitespace-only value becomes null. The run timestamp is converted with
            // ToUniversalTime, which treats a DateTime of Unspecified kind as local time. A PAYGW
            // or gross total that is null or zero is sent as 0, so the totals block always carries
            // both amounts unless isUpdate is true.
            payload.Rp = new Rp
            {
                SoftwareInformationBusinessManagementSystemId = payEvntView.BmsId,
                AustralianBusinessNumberId = inoe(payEvntView.PayerAbn) ? null : payEvntView.PayerAbn.Replace(" ", ""),
                WithholdingPayerNumberId = inoe(payEvntView.PayerWpn) ? null : payEvntView.PayerWpn.Replace(" ", ""),
                OrganisationDetailsOrganisationBranchC = payEvntView.PayerBranchCode,
                OrganisationName = new OrganisationName
                {
                    DetailsOrganisationalNameT = payEvntView.PayerOrganisationName,
                    PersonUnstructuredNameFullNameT = payEvntView.PayerContactName
                },
                ElectronicContact = new Evnt.ElectronicContact
                {
                    ElectronicMailAddressT = payEvntView.PayerEmailAddress,
                    TelephoneMinimalN = payEvntView.PayerBusinessHoursPhoneNumber
                },
                AddressDetailsPostal = new AddressDetailsPostal
                {
                    Line1T = StripIllegalChars(payEvntView.PayerAddressLine1),
                    Line2T = StripIllegalChars(payEvntView.PayerAddressLine2),
                    LocalityNameT = StripIllegalChars(payEvntView.PayerSuburbOrTown),
                    StateOrTerritoryC = payEvntView.PayerStateOrTerritory,
                    PostcodeT = payEvntView.PayerPostcode,
                    CountryC = payEvntView.PayerCountryCode
                },
                Payroll = new Payroll
                {
                    PaymentRecordTransactionD = payEvntView.PayUpdateDate,
                    InteractionRecordCt = payEvntView.PayeeRecordCount,
                    MessageTimestampGenerationDt =  payEvntView.RunDateTimeStamp.ToUniversalTime(),
                    InteractionTransactionId = payEvntView.SubmissionId,
                    AmendmentI = payEvntView.FullFileReplacementIndicator,
                    IncomeTaxAndRemuneration = isUpdate ? null : new IncomeTaxAndRemuneration
                    {
                        PayAsYouGoWithholdingTaxWithheldA = payEvntView.PayerTotalPaygwAmount == null || !hasval(payEvntView.PayerTotalPaygwAmount) ? decimal.Zero : payEvntView.PayerTotalPaygwAmount.Value,
                        TotalGrossPaymentsWithholdingA = !hasval(payEvntView.PayerTotalATOGrossPayments) ? decimal.Zero : payEvntView.PayerTotalATOGrossPayments.Value
                    }
                },
                Declaration =  new Evnt.Declaration
                {
                    SignatoryIdentifierT = payEvntView.RpPayerDeclarerIdentifier,
                    SignatureD = payEvntView.RpPayerDeclarationDate,
                    StatementAcceptedI = payEvntView.RpPayerDeclarationAcceptanceIndicator
                }
            };

            // The whole intermediary block hangs on the agent ABN being non-blank. If only the
            // agent number or contact is filled in, no Int block is sent. The agent number also
            // has its spaces removed and is null when blank.
            payload.Int = inoe(payEvntView.IntRegisteredAgentAbn) ? null : new Int
            {
                AustralianBusinessNumberId = inoe(payEvntView.IntRegisteredAgentAbn) ? null : payEvntView.IntRegisteredAgentAbn.Replace(" ", ""),
                TaxAgentNumberId = inoe(payEvntView.IntRegisteredAgentNumber) ? null : payEvntView.IntRegisteredAgentNumber.Replace(" ", ""),
                PersonUnstructuredNameFullNameT = payEvntView.IntRegisteredAgentContactName,
                ElectronicContact = new Evnt.ElectronicContact
                {
                    ElectronicMailAddressT = payEvntView.IntRegisteredAgentEmailAddress,
                    TelephoneMinimalN = payEvntView.IntRegisteredAgentBusinessHoursPhoneNumber
                },
                Declaration = new Evnt.Declaration
                {
                    SignatoryIdentifierT = payEvntView.IntRegisteredAgentDeclarerIdentifier,
                    SignatureD = payEvntView.IntRegisteredAgentDeclarationDate,
                    StatementAcceptedI = payEvntView.IntRegisteredAgentDeclarationAcceptanceIndicator
                }
            };

            // The payload is a new object, but the view passed in still holds the rounded totals.
            return payload;
        }
        /// <summary>
        /// True for null, "" and whitespace-only strings. Throughout this class it decides when an
        /// identifier becomes null and when an optional group is left out.
        /// </summary>
        private static bool inoe (string str)
        {
            return string.IsNullOrWhiteSpace(str);
        }

        /// <summary>
        /// True only for a non-null value other than zero, so 0.00 is treated the same as missing
        /// and the groups gated on it are not created. Negative amounts count as present.
        /// </summary>
        private static bool hasval (decimal? dec)
        {
            return dec.HasValue && dec.Value != decimal.Zero;
        }

        /// <summary>
        /// Null stays null. Otherwise the value is rounded to two places half-to-even: 2.345
        /// becomes 2.34 and 2.355 becomes 2.36.
        /// </summary>
        private static decimal? Rounding(decimal? dec)
        {
            return dec.HasValue ? Decimal.Round(dec.Value, 2) : default(decimal?);
        }

        // PAYEVNTEMP
        public static PAYEVNTEMP0003 GeneratePayEvntEmpPayloadDb(PayEvnt0003EmpView payEvntEmpView, List<PayEvnt0003EmpEtpView> etps, List<PayEvnt0003EmpAllowanceItemView> allowanceItems, List<PayEvnt0003EmpDeductionItemView> deductionItems)
        {
            // Every payee amount is rounded in place before any hasval test. A value like 0.004
            // therefore becomes 0.00, and its group is left out as if it were empty.
            payEvntEmpView.InbPayeeGrossPayments = Rounding(payEvntEmpView.InbPayeeGrossPayments);
            payEvntEmpView.InbPayeeCdepPaymentAmount = Rounding(payEvntEmpView.InbPayeeCdepPaymentAmount);
            payEvntEmpView.InbPayeeTotalInbPaygwAmount = Rounding(payEvntEmpView.InbPayeeTotalInbPaygwAmount);
            payEvntEmpView.InbPayeeExemptForeignIncomeAmount = Rounding(payEvntEmpView.InbPayeeExemptForeignIncomeAmount);
            payEvntEmpView.PayeeVoluntaryAgreementGrossPayment = Rounding(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment);
            payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount = Rounding(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount);
            payEvntEmpView.PsiPayeeLabourHireGrossPayment = Rounding(payEvntEmpView.PsiPayeeLabourHireGrossPayment);
            payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount = Rounding(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount);
            payEvntEmpView.PayeeOtherSpecifiedGrossPayments = Rounding(payEvntEmpView.PayeeOtherSpecifiedGrossPayments);
            payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount = Rounding(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount);
            payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount = Rounding(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount);
            payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid = Rounding(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid);
            payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount = Rounding(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount);
            payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment = Rounding(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment);
            payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount = Rounding(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount);
            payEvntEmpView.PayeeGrossPaymentsForeignEmployment = Rounding(payEvntEmpView.PayeeGrossPaymentsForeignEmployment);
            payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid = Rounding(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid);
            payEvntEmpView.PayeeTotalFeiPaygwAmount = Rounding(payEvntEmpView.PayeeTotalFeiPaygwAmount);
            payEvntEmpView.PayeeLumpSumPaymentA = Rounding(payEvntEmpView.PayeeLumpSumPaymentA);
            payEvntEmpView.PayeeLumpSumPaymentB = Rounding(payEvntEmpView.PayeeLumpSumPaymentB);
            payEvntEmpView.PayeeLumpSumPaymentD = Rounding(payEvntEmpView.PayeeLumpSumPaymentD);
            payEvntEmpView.PayeeLumpSumPaymentE = Rounding(payEvntEmpView.PayeeLumpSumPaymentE);
            
            payEvntEmpView.SuperGuaranteeAmount = Rounding(payEvntEmpView.SuperGuaranteeAmount);
            payEvntEmpView.OteAmount = Rounding(payEvntEmpView.OteAmount);
            payEvntEmpView.ReportableEmployerSuperContribution = Rounding(payEvntEmpView.ReportableEmployerSuperContribution);

            payEvntEmpView.PayeeRfbTaxableAmount = Rounding(payEvntEmpView.PayeeRfbTaxableAmount);
            payEvntEmpView.PayeeRfbExemptAmount = Rounding(payEvntEmpView.PayeeRfbExemptAmount);
            payEvntEmpView.PayeeTaxOffsetVariationAmount = Rounding(payEvntEmpView.PayeeTaxOffsetVariationAmount);

            // TFN and contractor ABN lose all spaces and become null when blank. The payroll ID is
            // copied as given.
            var payload = new PAYEVNTEMP0003
            {
                Payee = new Payee
                {
                    Identifiers = new Identifiers
                    {
                        TaxFileNumberId = inoe(payEvntEmpView.PayeeTFN) ? null : payEvntEmpView.PayeeTFN.Replace(" ", ""),
                        AustralianBusinessNumberId = inoe(payEvntEmpView.ContractorABN) ? null : payEvntEmpView.ContractorABN.Replace(" ", ""),
                        EmploymentPayrollNumberId = payEvntEmpView.PayeePayrollID
                    },
                    PersonNameDetails = new PersonNameDetails
                    {
                        FamilyNameT = payEvntEmpView.PayeeFamilyName,
                        GivenNameT = payEvntEmpView.PayeeFirstName,
                        OtherGivenNameT = payEvntEmpView.PayeeOtherName
                    }
                }
            };

            // The demographic block is created only if at least one birth part is positive. Day
            // and month each get a Specified flag that follows their own value. For example, day
            // 0, month 5, year 1990 gives BirthM 5 marked as specified, BirthDm not specified, and
            // BirthY 1990.
            if (payEvntEmpView.PayeeDayofBirth > 0 || payEvntEmpView.PayeeMonthofBirth > 0 || payEvntEmpView.PayeeYearofBirth > 0)
            {
                payload.Payee.PersonDemographicDetails = new PersonDemographicDetails();

                if (payEvntEmpView.PayeeDayofBirth > 0)
                {
                    payload.Payee.PersonDemographicDetails.BirthDm = payEvntEmpView.PayeeDayofBirth;
                    payload.Payee.PersonDemographicDetails.BirthDmSpecified = true;
                }
                else
                {
                    payload.Payee.PersonDemographicDetails.BirthDmSpecified = false;
                }

                if (payEvntEmpView.PayeeMonthofBirth > 0)
                {
                    payload.Payee.PersonDemographicDetails.BirthM = payEvntEmpView.PayeeMonthofBirth;
                    payload.Payee.PersonDemographicDetails.BirthMSpecified = true;
                }
                else
                {
                    payload.Payee.PersonDemographicDetails.BirthMSpecified = false;
                }

                if (payEvntEmpView.PayeeYearofBirth > 0)
                {
                    // The year is assigned without a Specified flag being set in this method, and
                    // a zero year leaves BirthY at its default.
                    payload.Payee.PersonDemographicDetails.BirthY = payEvntEmpView.PayeeYearofBirth;
                }
            }

            // Street, second line and locality are filtered by StripIllegalChars. A blank state or
            // the literal code "OTH" becomes an empty string, not null. A blank postcode or the
            // literal "9999" becomes null. The country code is copied unchanged.
            payload.Payee.AddressDetails = new AddressDetails
            {
                Line1T = StripIllegalChars(payEvntEmpView.PayeeAddressLine1),
                Line2T = StripIllegalChars(payEvntEmpView.PayeeAddressLine2),
                LocalityNameT = StripIllegalChars(payEvntEmpView.PayeeSuburbOrTown),
                StateOrTerritoryC = inoe(payEvntEmpView.PayeeStateOrTerritory) || payEvntEmpView.PayeeStateOrTerritory == "OTH" ? "" : payEvntEmpView.PayeeStateOrTerritory,
                PostcodeT = inoe(payEvntEmpView.PayeePostcode) || payEvntEmpView.PayeePostcode == "9999" ? null : payEvntEmpView.PayeePostcode,
                CountryC = payEvntEmpView.PayeeCountryCode
            };

            // The contact block is dropped only when both email and phone are blank. If just one
            // is present, the other is still copied as given, even when it is whitespace.
            payload.Payee.ElectronicContact = inoe(payEvntEmpView.PayeeEmailAddress) && inoe(payEvntEmpView.PayeePhoneNumber) ? null : new EvntEmp.ElectronicContact
            {
                ElectronicMailAddressT = payEvntEmpView.PayeeEmailAddress,
                TelephoneMinimalN = payEvntEmpView.PayeePhoneNumber
            };

            // EmployerConditions exists when either date is present. A missing commencement date
            // is stored as default(DateTime) with EmploymentStartDSpecified false, so the start
            // element is not written.
            payload.Payee.EmployerConditions = payEvntEmpView.PayeeCommencementDate == null && payEvntEmpView.PayeeCessationDate == null ? null : new EmployerConditions
            {
                EmploymentStartD = payEvntEmpView.PayeeCommencementDate == null ? default(DateTime) : payEvntEmpView.PayeeCommencementDate.Value,
                EmploymentStartDSpecified = payEvntEmpView.PayeeCommencementDate != null
            };

            // The null test here also guarantees EmployerConditions was created above, because a
            // non-null cessation date makes that block non-null. Cessation dates on or before 1
            // January 1901 are ignored, leaving EmploymentEndDSpecified false. Because day and
            // month are both 01, the parsed date is the same in any culture.
            if(payEvntEmpView.PayeeCessationDate != null && payEvntEmpView.PayeeCessationDate > DateTime.Parse("01/01/1901"))
            {
                payload.Payee.EmployerConditions.EmploymentEndD = payEvntEmpView.PayeeCessationDate.Value;
                payload.Payee.EmployerConditions.EmploymentEndDSpecified = true;
            }

            // This container is always present, whatever amounts follow. It carries the payroll
            // period start, end and final-event flag as given.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding = new RemunerationIncomeTaxPayAsYouGoWithholding
            {
                PayrollPeriod = new PayrollPeriod
                {
                    StartD = payEvntEmpView.PeriodStartDate,
                    EndD = payEvntEmpView.PeriodEndDate,
                    PayrollEventFinalI = payEvntEmpView.FinalEventIndicator
                }
            };

            // Created when any of the four amounts is non-zero. GrossA is always written and falls
            // back to 0. CDEP and exempt foreign income are written only when non-zero, through
            // their Specified flags. Example: gross 0 and CDEP 100 gives a block with GrossA 0 and
            // a specified CDEP of 100.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.IndividualNonBusiness = (hasval(payEvntEmpView.InbPayeeGrossPayments) || hasval(payEvntEmpView.InbPayeeCdepPaymentAmount) || hasval(payEvntEmpView.InbPayeeTotalInbPaygwAmount) || hasval(payEvntEmpView.InbPayeeExemptForeignIncomeAmount)) ? new IndividualNonBusiness
            {
                GrossA = payEvntEmpView.InbPayeeGrossPayments == null ? 0.0M : payEvntEmpView.InbPayeeGrossPayments.GetValueOrDefault(),
                CommunityDevelopmentEmploymentProjectA = payEvntEmpView.InbPayeeCdepPaymentAmount == null ? decimal.Zero : payEvntEmpView.InbPayeeCdepPaymentAmount.Value,
                CommunityDevelopmentEmploymentProjectASpecified = hasval(payEvntEmpView.InbPayeeCdepPaymentAmount),
                TaxWithheldA = !hasval(payEvntEmpView.InbPayeeTotalInbPaygwAmount) ? decimal.Zero : payEvntEmpView.InbPayeeTotalInbPaygwAmount.Value,
                ExemptForeignEmploymentIncomeA = payEvntEmpView.InbPayeeExemptForeignIncomeAmount == null ? decimal.Zero : payEvntEmpView.InbPayeeExemptForeignIncomeAmount.Value,
                ExemptForeignEmploymentIncomeASpecified = hasval(payEvntEmpView.InbPayeeExemptForeignIncomeAmount)
            } : null;

            // This group and the three like it below follow one pattern. The group exists when
            // either its gross or its withheld amount is non-zero, and the missing side is then
            // sent as 0.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.VoluntaryAgreement = (hasval(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment) || hasval(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount)) ? new VoluntaryAgreement
            {
                GrossA = !hasval(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment) ? decimal.Zero : payEvntEmpView.PayeeVoluntaryAgreementGrossPayment.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount) ? decimal.Zero : payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount.Value
            } : null;

            // Same rule as the voluntary agreement group, applied to the labour hire amounts.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.LabourHireArrangementPayment = (hasval(payEvntEmpView.PsiPayeeLabourHireGrossPayment) || hasval(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount)) ? new LabourHireArrangementPayment
            {
                GrossA = !hasval(payEvntEmpView.PsiPayeeLabourHireGrossPayment) ? decimal.Zero : payEvntEmpView.PsiPayeeLabourHireGrossPayment.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount) ? decimal.Zero : payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount.Value
            } : null;

            // Same rule, applied to the other specified payments and their withholding.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.SpecifiedByRegulationPayment = (hasval(payEvntEmpView.PayeeOtherSpecifiedGrossPayments) || hasval(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount)) ? new SpecifiedByRegulationPayment
            {
                GrossA = !hasval(payEvntEmpView.PayeeOtherSpecifiedGrossPayments) ? decimal.Zero : payEvntEmpView.PayeeOtherSpecifiedGrossPayments.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount) ? decimal.Zero : payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount.Value
            } : null;

            // Three amounts gate this group: gross, foreign tax paid and PAYGW. Any one being
            // non-zero creates it, and the rest are sent as 0.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.JointPetroleumDevelopmentAreaPayment = (hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount) || hasval(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount) || hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid)) ? new JointPetroleumDevelopmentAreaPayment
            {
                A = !hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount) ? decimal.Zero : payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount.Value,
                ForeignWithholdingA = !hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid) ? decimal.Zero : payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount) ? decimal.Zero : payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount.Value
            } : null;

            // Same gross-or-withheld rule as the voluntary agreement group, applied to the working
            // holiday maker amounts.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.WorkingHolidayMaker = (hasval(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment) || hasval(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount)) ? new WorkingHolidayMaker
            {
                GrossA = !hasval(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment) ? decimal.Zero : payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount) ? decimal.Zero : payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount.Value
            } : null;

            // Present if any of the foreign resident PAYGW, foreign tax paid or gross is non-zero;
            // the absent amounts are sent as 0.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.PaymentToForeignResident = (hasval(payEvntEmpView.PayeeTotalFeiPaygwAmount) || hasval(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid) || hasval(payEvntEmpView.PayeeGrossPaymentsForeignEmployment)) ? new PaymentToForeignResident
            {
                GrossA = !hasval(payEvntEmpView.PayeeGrossPaymentsForeignEmployment) ? decimal.Zero : payEvntEmpView.PayeeGrossPaymentsForeignEmployment.Value,
                ForeignWithholdingA = !hasval(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid) ? decimal.Zero : payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid.Value,
                TaxWithheldA = !hasval(payEvntEmpView.PayeeTotalFeiPaygwAmount) ? decimal.Zero : payEvntEmpView.PayeeTotalFeiPaygwAmount.Value
            } : null;

            // An empty list gives a null array, so the collection is left out. The loop then runs
            // zero times, so the null array is never indexed. The elements follow list order. etps
            // itself must not be null, because Count is read on it.
            var etpArray = etps.Count < 1 ? null : new EmploymentTerminationPayment[etps.Count];
            int num = 0;
            foreach (var etp in etps)
            {
                // These rounded values are written back onto each ETP view object in the caller's
                // list.
                etp.PayeeTerminationPaymentTaxFreeComponent = Rounding(etp.PayeeTerminationPaymentTaxFreeComponent);
                etp.PayeeTerminationPaymentTaxableComponent = Rounding(etp.PayeeTerminationPaymentTaxableComponent);
                etp.PayeeTotalEtpPaygwAmount = Rounding(etp.PayeeTotalEtpPaygwAmount);

                // Each null amount becomes 0. The extra decimal.Round on the tax-free component
                // leaves it unchanged, because it was already rounded to two places.
                etpArray[num++] = new EmploymentTerminationPayment
                {
                    TypeC = etp.EtpCode,
                    SuperannuationTaxFreeComponentA = decimal.Round(etp.PayeeTerminationPaymentTaxFreeComponent == null ? decimal.Zero : etp.PayeeTerminationPaymentTaxFreeComponent.Value, 2),
                    SuperannuationEmploymentTerminationTaxableComponentTotalA = etp.PayeeTerminationPaymentTaxableComponent == null ? decimal.Zero : etp.PayeeTerminationPaymentTaxableComponent.Value,
                    TaxWithheldA = etp.PayeeTotalEtpPaygwAmount == null ? decimal.Zero : etp.PayeeTotalEtpPaygwAmount.Value
                };
                // num was already advanced by the assignment above, so num - 1 is the element just
                // added. Without a date, PaymentRecordPaymentEffectiveD keeps its default.
                if (etp.PayeeEtpPaymentDate != null)
                    etpArray[num - 1].PaymentRecordPaymentEffectiveD = etp.PayeeEtpPaymentDate.Value;
            }

            // Null when there were no ETPs; otherwise one entry per ETP in list order.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.EmploymentTerminationPaymentCollection = etpArray;

            // Present when any of lump sums A, B, D or E is non-zero. A is a nested object with
            // its type code, which is null when blank. B, D and E are value fields gated by
            // Specified flags. Example: A 0 and B 500 gives LumpSumPaymentA null and a specified
            // LumpSumBA of 500.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.UnusedAnnualOrLongServiceLeavePayment = (hasval(payEvntEmpView.PayeeLumpSumPaymentA) || hasval(payEvntEmpView.PayeeLumpSumPaymentB) || hasval(payEvntEmpView.PayeeLumpSumPaymentD) || hasval(payEvntEmpView.PayeeLumpSumPaymentE)) ? new UnusedAnnualOrLongServiceLeavePayment
            {
                LumpSumPaymentA = hasval(payEvntEmpView.PayeeLumpSumPaymentA) ? new LumpSumPaymentA
                {
                    LumpSumAC = inoe(payEvntEmpView.PayeeLumpSumPaymentAType) ? null : payEvntEmpView.PayeeLumpSumPaymentAType,
                    LumpSumAA = payEvntEmpView.PayeeLumpSumPaymentA.Value
                } : null,
                LumpSumBA = hasval(payEvntEmpView.PayeeLumpSumPaymentB) ? payEvntEmpView.PayeeLumpSumPaymentB.Value : decimal.Zero,
                LumpSumBASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentB),
                LumpSumDA = payEvntEmpView.PayeeLumpSumPaymentD == null ? decimal.Zero : payEvntEmpView.PayeeLumpSumPaymentD.Value,
                LumpSumDASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentD),
                LumpSumEA = payEvntEmpView.PayeeLumpSumPaymentE == null ? decimal.Zero : payEvntEmpView.PayeeLumpSumPaymentE.Value,
                LumpSumEASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentE)
            } : null;

            // Same pattern as the ETPs: a null array for an empty list, otherwise one Allowance
            // per item in order. The type codes are copied as given.
            var allowArray = allowanceItems.Count < 1 ? null : new Allowance[allowanceItems.Count];
            num = 0;
            foreach (var allow in allowanceItems)
            {
                // The rounded amount is written back onto the caller's allowance item; a null
                // amount is sent as 0.
                allow.PayeeAllowanceAmount = Rounding(allow.PayeeAllowanceAmount);

                allowArray[num++] = new Allowance
                {
                    TypeC = allow.AllowanceType,
                    OtherAllowanceTypeDe = allow.OtherAllowanceType,
                    IndividualNonBusinessEmploymentAllowancesA = allow.PayeeAllowanceAmount == null ? decimal.Zero : allow.PayeeAllowanceAmount.Value
                };
            }
            // Null when there are no allowances, which leaves the collection out of the payload.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.AllowanceCollection = allowArray;

            // There is one Deduction per item, in list order, and a null amount becomes 0.
            var deducArray = deductionItems.Count < 1 ? null : new Deduction[deductionItems.Count];
            num = 0;
            foreach (var deduc in deductionItems)
            {
                // The rounded deduction amount replaces the item's own value in the caller's list.
                deduc.PayeeDeductionAmount = Rounding(deduc.PayeeDeductionAmount);

                deducArray[num++] = new Deduction
                {
                    TypeC = deduc.DeductionType,
                    A = deduc.PayeeDeductionAmount == null ? decimal.Zero : deduc.PayeeDeductionAmount.Value
                };
            }
            // Null when deductionItems is empty.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.DeductionCollection = deducArray;

            // This block is always created. OTE is always marked as specified, so a missing OTE is
            // written as 0. Employer reportable and SG amounts are written only when non-zero.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.SuperannuationContribution = new SuperannuationContribution
            {
                OrdinaryTimeEarningsA = payEvntEmpView.OteAmount.GetValueOrDefault(),
                OrdinaryTimeEarningsASpecified = true,
                EmployerReportableA = payEvntEmpView.ReportableEmployerSuperContribution.GetValueOrDefault(),
                EmployerReportableASpecified = hasval(payEvntEmpView.ReportableEmployerSuperContribution),
                EmployerContributionsSuperannuationGuaranteeA = payEvntEmpView.SuperGuaranteeAmount.GetValueOrDefault(),
                EmployerContributionsSuperannuationGuaranteeASpecified = (hasval(payEvntEmpView.SuperGuaranteeAmount))
            };

            // Present when either the taxable or the exempt fringe benefit amount is non-zero, and
            // each amount carries its own Specified flag. Example: taxable 0 and exempt 250 gives
            // the block with only the exempt amount specified.
            payload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.IncomeFringeBenefitsReportable = (hasval(payEvntEmpView.PayeeRfbTaxableAmount) || hasval(payEvntEmpView.PayeeRfbExemptAmount)) ? new IncomeFringeBenefitsReportable
            {
                TaxableIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbTaxableAmount == null ? 0.0M : payEvntEmpView.PayeeRfbTaxableAmount.GetValueOrDefault(),
                TaxableIncomeFringeBenefitsReportableASpecified = hasval(payEvntEmpView.PayeeRfbTaxableAmount),
                ExemptIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbExemptAmount == null ? 0.0M : payEvntEmpView.PayeeRfbExemptAmount.GetValueOrDefault(),
                ExemptIncomeFringeBenefitsReportableASpecified = hasval(payEvntEmpView.PayeeRfbExemptAmount)
            } : null;

            // A null indicator counts as false; the same holds for the trade support loan flag on
            // the next line.
            bool isStudentLoan = payEvntEmpView.PayeeStudentLoanIndicator == null ? false : payEvntEmpView.PayeeStudentLoanIndicator.Value ? true : false;
            bool isTrailing = payEvntEmpView.PayeeTradeSupportLoanIndicator == null ? false : payEvntEmpView.PayeeTradeSupportLoanIndicator.Value ? true : false;

            // TFND is built when the residency status or the employment basis code is non-blank.
            // The combined loan repayment flag is true if either loan indicator is true. Example:
            // student loan false and trade support true gives the combined flag true and
            // StudentLoanStudentFinancialSupplementSchemeI false. A null tax-free-threshold flag
            // is sent as false.
            var tfnd = inoe(payEvntEmpView.TfndPayeeResidencyStatus) && inoe(payEvntEmpView.TfndPayeeEmploymentTypeCode) ? null : new TFND
            {
                ResidencyTaxPurposesPersonStatusC = payEvntEmpView.TfndPayeeResidencyStatus,
                PaymentArrangementPaymentBasisC = payEvntEmpView.TfndPayeeEmploymentTypeCode,
                TaxOffsetClaimTaxFreeThresholdI = payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed == null ? false : payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed.Value,
                IncomeTaxPayAsYouGoWithholdingStudyAndTrainingLoanRepaymentI = isStudentLoan || isTrailing,
                StudentLoanStudentFinancialSupplementSchemeI = payEvntEmpView.PayeeStudentLoanIndicator == null ? false : payEvntEmpView.PayeeStudentLoanIndicator.Value
            };

            // The declaration and the Onboarding block exist only alongside TFND. Without TFND,
            // Payee.Onboarding is never assigned, and declaration fields on the view are ignored.
            EvntEmp.Declaration declaration = null; 
            if (tfnd != null)
            {
                declaration = new EvntEmp.Declaration
                {
                    StatementAcceptedI = payEvntEmpView.PayeeDeclarationAcceptanceIndicator == null ? false : payEvntEmpView.PayeeDeclarationAcceptanceIndicator.Value
                };

                // Without a declaration date, SignatureD keeps its default value.
                if (payEvntEmpView.PayeeDeclarationDate != null)
                    declaration.SignatureD = payEvntEmpView.PayeeDeclarationDate.Value;
                
                payload.Payee.Onboarding = new Onboarding
                {
                    TFND = tfnd,
                    Declaration = declaration
                };
            }

            // Returns the payee payload; the view, ETP, allowance and deduction objects passed in
            // now hold rounded amounts.
            return payload;
        }

        /// <summary>
        /// Serializes value as the given type into indented XML with no XML declaration. The
        /// namespaces in ns supply the prefixes written on the root element. A new XmlSerializer is
        /// built on every call, and value should be an instance of type for Serialize to succeed.
        /// </summary>
        public static string SerializeToString(Type type, object value, XmlSerializerNamespaces ns)
        {
            XmlSerializer serializer = new XmlSerializer(type);

            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.OmitXmlDeclaration = true;

            using (StringWriter textWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, settings))
                {
                    serializer.Serialize(xmlWriter, value, ns);
                    // The text is read from the StringWriter that the XmlWriter writes into, while
                    // still inside both using blocks.
                    return textWriter.ToString();
                }
            }
        }
    }
}
