/*
 * Builds the XML payloads for a pay event report and its per-employee child reports from database
 * views, and writes error messages back against pay event and employee rows. The constructor turns
 * a MeridianDbContext into an NHibernate session factory, opens one session and hands it to
 * PayEvnt0002Manager, so the manager's reads and the two raw SQL updates share that session until
 * Dispose rolls back any open transaction and closes it. ReadPayEvntFromPayEventId maps the parent
 * view with GeneratePayEvntPayloadDb and serialises it. It then loads each employee's termination
 * payments, deductions and allowances through short-lived sibling controllers, maps them with
 * GeneratePayEvntEmpPayloadDb and serialises each employee to its own string. The two static
 * mapping methods only copy values and decide which optional groups to emit; they never touch a
 * session.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using DorriRex.Managers;
using DorriRex.Utils;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using PayEvnt = WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using PayEvntEmp = WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using NHibernate;

namespace DorriRex.Controllers
{
    public class PayEvnt0002Controller : IDisposable
    {
        /// <summary>
        /// Kept so that ReadPayEvntFromPayEventId can build the sibling employee controllers from
        /// the same context this instance was created with.
        /// </summary>
        public readonly MeridianDbContext MeridianDbContext;
        /// <summary>
        /// Session factory built from the context in the constructor; only used here to open
        /// Session.
        /// </summary>
        public ISessionFactory MeridianContext;
        /// <summary>
        /// Wraps the same Session as this controller, so its reads and this controller's updates
        /// run on one connection; Dispose sets it to null.
        /// </summary>
        public PayEvnt0002Manager PayEvnt0002Manager;
		/// <summary>
		/// The single session for this instance; it is opened in the constructor and closed only by
		/// Dispose.
		/// </summary>
		public readonly ISession Session;
        /// <summary>
        /// Leaves every field null, so the instance can do no database work and Dispose only clears
        /// the manager.
        /// </summary>
        public PayEvnt0002Controller()
        {
        }

        /// <summary>
        /// Order matters here: the factory must exist before OpenSession, and the manager must be
        /// built after Session is assigned so it receives the open session rather than null.
        /// </summary>
        public PayEvnt0002Controller(MeridianDbContext meridianDbContext)
        {
            MeridianDbContext = meridianDbContext;
            MeridianContext = Helper.CreatePayrollSession(MeridianDbContext);
            Session = MeridianContext.OpenSession();

            PayEvnt0002Manager = new PayEvnt0002Manager(Session);
        }

        /// <summary>
        /// Safe to call on an instance made with the parameterless constructor, because everything
        /// that touches Session is guarded by the null check.
        /// </summary>
        public void Dispose()
        {
			if (Session != null)
			{
				// Any transaction still active at this point was neither committed nor rolled back
				// by the save methods, so it is rolled back rather than left to close with the
				// session.
				var transaction = Session.GetCurrentTransaction();
				if (transaction != null && transaction.IsActive)
				{
					transaction.Rollback();
				}

				Session.Close();
				Session.Dispose();
			}

			PayEvnt0002Manager = null;
        }

        /// <summary>
        /// Stores message in cErrorMessage of the pay event row whose idPayEvnt equals payEvntId,
        /// inside its own transaction on the shared session; a missing id updates no rows and still
        /// commits.
        /// </summary>
        public void SavePayEvnt0002Message(int payEvntId, string message)
        {
            var transaction = Session.BeginTransaction();
            try
            {
                // Values are bound as named parameters, so message text is never spliced into the
                // SQL.
                const string sql = "UPDATE [dbo].[_iptblEmployeePayEvnt] SET cErrorMessage = :message WHERE idPayEvnt = :id";

                Session.CreateSQLQuery(sql)
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntId)
                    .ExecuteUpdate();

                // Commits only if the transaction is still active.
                if (transaction.IsActive)
                {
                    transaction.Commit();
                }

            }
            catch (Exception)
            {
                // On any failure the update is rolled back before the exception is rethrown
                // unchanged to the caller.
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }
                throw;
            }
        }

        /// <summary>
        /// Same pattern as SavePayEvnt0002Message, but it targets the employee row keyed by
        /// idPayEvntEmp.
        /// </summary>
        public void SavePayEvntEmp0002Message(int payEvntEmpId, string message)
        {
            var transaction = Session.BeginTransaction();
            try
            {
                const string sql = "UPDATE [dbo].[_iptblEmployeePayEvntEmp] SET cErrorMessage = :message WHERE idPayEvntEmp = :id";

                Session.CreateSQLQuery(sql)
                    .SetParameter("message", message)
                    .SetParameter("id", payEvntEmpId)
                    .ExecuteUpdate();

                if (transaction.IsActive)
                {
                    transaction.Commit();
                }
            }
            catch (Exception)
            {
                if (transaction.IsActive)
                {
                    transaction.Rollback();
                }
                throw;
            }
        }

        /// <summary>
        /// Goes through the manager, so the read uses this controller's shared session.
        /// </summary>
        public PayEvnt0002View GetPayEvnt0002Details(int idPayEvnt)
        {
            return PayEvnt0002Manager.GetPayEvnt0002Details(idPayEvnt);
        }

        /// <summary>
        /// Produces one XML string for the pay event plus one per employee row, in the order
        /// GetPayEvnt0002EmpList returns them; an event with no employees yields an empty
        /// childXmls.
        /// </summary>
        public void ReadPayEvntFromPayEventId(int PayEventID, out string parentXml, out List<string> childXmls) 
        { 
            // Created before the try so the caller gets a list even when no employee is processed.
            childXmls = new List<string>();
            var payEvntEmpController = new PayEvnt0002EmpController(MeridianDbContext);
            var payEvntEmpEtpController = new PayEvnt0002EmpEtpController(MeridianDbContext);
            var payEvntEmpAllowanceItemController = new PayEvnt0002EmpAllowanceItemController(MeridianDbContext);
            var payEvntEmpDeductionItemController = new PayEvnt0002EmpDeductionItemController(MeridianDbContext);

            // The finally disposes all four sibling controllers whether mapping or serialisation
            // succeeds or throws; if an exception escapes, the out values never reach the caller.
            try
            {
                var payEvntPayload = GeneratePayEvntPayloadDb(GetPayEvnt0002Details(PayEventID));
                // Uses the report's own namespace set and the serializer's default output, which
                // includes an XML declaration.
                parentXml = SerialiseXmlToString(typeof(PAYEVNT0002), payEvntPayload, PAYEVNT0002NameSpaces.GetNameSpaces());

                foreach (var payevntemp in payEvntEmpController.GetPayEvnt0002EmpList(PayEventID))
                {
                    var etps = payEvntEmpEtpController.GetPayEvnt0002EmpEtpList(payevntemp.idPayEvntEmp);
                    var deductionItems = payEvntEmpDeductionItemController.GetPayEvnt0002EmpDeductionItemList(payevntemp.idPayEvntEmp);
                    var allowanceItems = payEvntEmpAllowanceItemController.GetPayEvnt0002EmpAllowanceItemList(payevntemp.idPayEvntEmp);
                    var empPayload = GeneratePayEvntEmpPayloadDb(payevntemp, etps, allowanceItems, deductionItems);
                    childXmls.Add(SerialiseXmlToString(typeof(PAYEVNTEMP0002), empPayload, PAYEVNTEMP0002NameSpaces.GetNameSpaces()));
                }
            }
            finally
            {
                payEvntEmpController.Dispose();
                payEvntEmpEtpController.Dispose();
                payEvntEmpAllowanceItemController.Dispose();
                payEvntEmpDeductionItemController.Dispose();
            }
        }

        /// <summary>
        /// Same walk as the other overload, but it serialises with SerializeToString (no
        /// declaration, indented, no namespace prefixes). It also returns the employee ids so that
        /// PayEvntEmpIDs[i] identifies the row behind childXmls[i].
        /// </summary>
        public void ReadPayEvntFromPayEventId(int PayEventID, out string parentXml, out List<string> childXmls, out List<int> PayEvntEmpIDs)
        {
            childXmls = new List<string>();
            PayEvntEmpIDs = new List<int>();
            var payEvntEmpController = new PayEvnt0002EmpController(MeridianDbContext);
            var payEvntEmpEtpController = new PayEvnt0002EmpEtpController(MeridianDbContext);
            var payEvntEmpAllowanceItemController = new PayEvnt0002EmpAllowanceItemController(MeridianDbContext);
            var payEvntEmpDeductionItemController = new PayEvnt0002EmpDeductionItemController(MeridianDbContext);

            try
            {
                var payEvntPayload = GeneratePayEvntPayloadDb(GetPayEvnt0002Details(PayEventID));
                parentXml = SerializeToString(payEvntPayload);

                foreach (var payevntemp in payEvntEmpController.GetPayEvnt0002EmpList(PayEventID))
                {
                    // The id is added before that employee is mapped, so if mapping throws the
                    // lists can differ in length when the exception leaves the method.
                    PayEvntEmpIDs.Add(payevntemp.idPayEvntEmp);
                    var etps = payEvntEmpEtpController.GetPayEvnt0002EmpEtpList(payevntemp.idPayEvntEmp);
                    var deductionItems = payEvntEmpDeductionItemController.GetPayEvnt0002EmpDeductionItemList(payevntemp.idPayEvntEmp);
                    var allowanceItems = payEvntEmpAllowanceItemController.GetPayEvnt0002EmpAllowanceItemList(payevntemp.idPayEvntEmp);
                    var empPayload = GeneratePayEvntEmpPayloadDb(payevntemp, etps, allowanceItems, deductionItems);
                    childXmls.Add(SerializeToString(empPayload));
                }
            }
            finally
            {
                payEvntEmpController.Dispose();
                payEvntEmpEtpController.Dispose();
                payEvntEmpAllowanceItemController.Dispose();
                payEvntEmpDeductionItemController.Dispose();
            }
        }

        /// <summary>
        /// Serialises o as the given type into a StringWriter, applying the caller's namespace
        /// prefixes.
        /// </summary>
        private string SerialiseXmlToString(Type type, object o, XmlSerializerNamespaces ns)
        {
            // A StringWriter reports UTF-16 as its encoding, so the XML declaration written here
            // names utf-16.
            StringWriter sw= new StringWriter();
            XmlSerializer s = new XmlSerializer(type);
            s.Serialize(sw, o, ns);
            return sw.ToString();
        }

        /// <summary>
        /// Serialises value as its runtime type, without an XML declaration and with indentation.
        /// </summary>
        public string SerializeToString(object value)
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            // Mapping the empty prefix to the empty namespace stops XmlSerializer from adding its
            // default xsi and xsd declarations to the root element.
            ns.Add("", "");

            XmlSerializer xmlSerializer = new XmlSerializer(value.GetType());
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.Indent = true;
            settings.OmitXmlDeclaration = true;
                        
            using (StringWriter textWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, settings))
                {
                    xmlSerializer.Serialize(xmlWriter, value, ns);
                    return textWriter.ToString();
                }
            }
        }

        #region Generate Payevnt, Employee PayloadsDB

        /// <summary>
        /// Maps the pay run view into the parent report, with the payer's declaration as the view
        /// holds it.
        /// </summary>
        public static PAYEVNT0002 GeneratePayEvntPayloadDb(PayEvnt0002View payEvntView)
        {
            var payEvnt = new PAYEVNT0002
            {
					
                Rp = new Rp { 
                    SoftwareInformationBusinessManagementSystemId = payEvntView.BmsId, 
                    AustralianBusinessNumberId= payEvntView.PayerAbn,
                    WithholdingPayerNumberId= payEvntView.PayerWpn, 
                    OrganisationDetailsOrganisationBranchC = payEvntView.PayerBranchCode, 
                    OrganisationName = new OrganisationName
                    {
                        DetailsOrganisationalNameT = payEvntView.PayerOrganisationName,
                        PersonUnstructuredNameFullNameT = payEvntView.PayerContactName
                    },

                    ElectronicContact = new PayEvnt.ElectronicContact{
                        ElectronicMailAddressT = payEvntView.PayerEmailAddress,
                        TelephoneMinimalN = payEvntView.PayerBusinessHoursPhoneNumber
                    },
                    AddressDetailsPostal = new AddressDetailsPostal
                    {					
                        Line1T = payEvntView.PayerAddressLine1,    
                        Line2T = payEvntView.PayerAddressLine2,    
                        LocalityNameT = payEvntView.PayerSuburbOrTown,    
                        StateOrTerritoryC = payEvntView.PayerStateOrTerritory,    
                        PostcodeT = payEvntView.PayerPostcode,    
                        CountryC = payEvntView.PayerCountryCode						
                    },
                    Payroll = new Payroll
                    {
                        PaymentRecordTransactionD = payEvntView.PayUpdateDate,    
                        InteractionRecordCt = payEvntView.PayeeRecordCount,
                        MessageTimestampGenerationDt = payEvntView.RunDateTimeStamp,    
                        InteractionTransactionId = payEvntView.SubmissionId,    
                        AmendmentI = payEvntView.FullFileReplacementIndicator,

                        IncomeTaxAndRemuneration = payEvntView.PayerTotalPaygwAmount == null && payEvntView.PayerTotalGrossPayments == null ? null : new IncomeTaxAndRemuneration
                        {
                            PayAsYouGoWithholdingTaxWithheldA = payEvntView.PayerTotalPaygwAmount.Value,
                            TotalGrossPaymentsWithholdingA = payEvntView.PayerTotalGrossPayments.Value
                        }					
                    },
                    Declaration = new PayEvnt.Declaration
                    {
                        SignatoryIdentifierT = payEvntView.RpPayerDeclarerIdentifier,
                        SignatureD = payEvntView.RpPayerDeclarationDate,
                        StatementAcceptedI = payEvntView.RpPayerDeclarationAcceptanceIndicator
                    }
                },
                Int = inoe(payEvntView.IntRegisteredAgentAbn) ? null :new Int{
                    AustralianBusinessNumberId = payEvntView.IntRegisteredAgentAbn,
                    TaxAgentNumberId = payEvntView.IntRegisteredAgentNumber,
                    PersonUnstructuredNameFullNameT = payEvntView.IntRegisteredAgentContactName,
                    ElectronicContact = new PayEvnt.ElectronicContact
                    {
                        ElectronicMailAddressT = payEvntView.IntRegisteredAgentEmailAddress,
                        TelephoneMinimalN = payEvntView.IntRegisteredAgentBusinessHoursPhoneNumber
                    },
                    Declaration = new PayEvnt.Declaration
                    {
                        SignatoryIdentifierT = payEvntView.IntRegisteredAgentDeclarerIdentifier,
                        SignatureD = payEvntView.IntRegisteredAgentDeclarationDate,
                        StatementAcceptedI = payEvntView.IntRegisteredAgentDeclarationAcceptanceIndicator
                    }
                }
            };

            return payEvnt;
        }

        /// <summary>
        /// True for null or "", the test used throughout the mappers to decide whether an optional
        /// text group exists.
        /// </summary>
        private static bool inoe(string str) => string.IsNullOrEmpty(str);


        /// <summary>
        /// Maps one employee view and its child lists into a payload. The optional groups (TFND,
        /// student loan, tax offset, income categories, lump sums, fringe benefits, onboarding) are
        /// each null when all of their source values are absent, so the serializer leaves them out.
        /// The three lists must be non-null, because their Count is read.
        /// </summary>
        public static PAYEVNTEMP0002 GeneratePayEvntEmpPayloadDb(
            PayEvnt0002EmpView payEvntEmpView,
            List<PayEvnt0002EmpEtpView> etps,
            List<PayEvnt0002EmpAllowanceItemView> allowanceItems,
            List<PayEvnt0002EmpDeductionItemView> deductionItems)
        {
            // TFND is skipped only when the employment type and residency are both empty and the
            // threshold flag is null; a null threshold flag inside a built TFND becomes false.
            var tfnd = inoe(payEvntEmpView.TfndPayeeEmploymentTypeCode) && inoe(payEvntEmpView.TfndPayeeResidencyStatus) && payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed == null ? null : new TFND
            {
                PaymentArrangementPaymentBasisC = payEvntEmpView.TfndPayeeEmploymentTypeCode,
                ResidencyTaxPurposesPersonStatusC = payEvntEmpView.TfndPayeeResidencyStatus,
                TaxOffsetClaimTaxFreeThresholdI = payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed == null ? false : payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed.Value
            };

            // Built when any of the three loan flags is present, and then all three .Value reads
            // need a value.
            var studentLoan = payEvntEmpView.PayeeHelpIndicator == null && payEvntEmpView.PayeeTradeSupportLoanIndicator == null && payEvntEmpView.PayeeStudentLoanIndicator == null ? null : new StudentLoan
            {
                HigherEducationLoanProgrammeI = payEvntEmpView.PayeeHelpIndicator.Value,
                TradeSupportI = payEvntEmpView.PayeeTradeSupportLoanIndicator.Value,
                StudentFinancialSupplementSchemeI = payEvntEmpView.PayeeStudentLoanIndicator.Value
            };

            // The senior offset flag alone decides this group; a null variation amount becomes
            // 0.00 with its Specified flag false, and XmlSerializer then omits that element.
            var taxOffsetClaim = payEvntEmpView.PayeeSeniorAustralianTaxOffsetClaimed == null ? null : new TaxOffsetClaim
            {
                SeniorAustraliansTaxOffsetI = payEvntEmpView.PayeeSeniorAustralianTaxOffsetClaimed.Value,
                DownwardVariationA = payEvntEmpView.PayeeTaxOffsetVariationAmount == null ? 0.00m : payEvntEmpView.PayeeTaxOffsetVariationAmount.Value,
                DownwardVariationASpecified = payEvntEmpView.PayeeTaxOffsetVariationAmount != null
            };

            var payEvntEmpPayload = new PAYEVNTEMP0002
            {
                Payee = new Payee
                {
                    Identifiers = new Identifiers
                    {
                        TaxFileNumberId = payEvntEmpView.PayeeTFN,
                        AustralianBusinessNumberId = payEvntEmpView.ContractorABN,
                        EmploymentPayrollNumberId = payEvntEmpView.PayeePayrollID
                    },

                    PersonNameDetails = new PersonNameDetails
                    {
                        FamilyNameT = payEvntEmpView.PayeeFamilyName,
                        GivenNameT = payEvntEmpView.PayeeFirstName,
                        OtherGivenNameT = payEvntEmpView.PayeeOtherName
                    },

                    PersonDemographicDetails = new PersonDemographicDetails
                    {
                        BirthDm = payEvntEmpView.PayeeDayofBirth,
                        BirthDmSpecified = true,
                        BirthM = payEvntEmpView.PayeeMonthofBirth,
                        BirthMSpecified = true,
                        BirthY = payEvntEmpView.PayeeYearofBirth
                    },

                    AddressDetails = new AddressDetails
                    {
                        Line1T = payEvntEmpView.PayeeAddressLine1,
                        Line2T = payEvntEmpView.PayeeAddressLine2,
                        LocalityNameT = payEvntEmpView.PayeeSuburbOrTown,
                        StateOrTerritoryC = payEvntEmpView.PayeeStateOrTerritory,
                        PostcodeT = payEvntEmpView.PayeePostcode,
                        CountryC = payEvntEmpView.PayeeCountryCode
                    },

                    ElectronicContact = inoe(payEvntEmpView.PayeeEmailAddress) && inoe(payEvntEmpView.PayeePhoneNumber) ? null : new PayEvntEmp.ElectronicContact 
                    {
                        ElectronicMailAddressT = payEvntEmpView.PayeeEmailAddress,
                        TelephoneMinimalN = payEvntEmpView.PayeePhoneNumber
                    },
                    EmployerConditions = payEvntEmpView.PayeeCommencementDate == null && payEvntEmpView.PayeeCessationDate == null ? null : new EmployerConditions
                    {
                        EmploymentStartD = payEvntEmpView.PayeeCommencementDate.GetValueOrDefault(),
                        EmploymentStartDSpecified = payEvntEmpView.PayeeCommencementDate != null
                    },

                    RemunerationIncomeTaxPayAsYouGoWithholding = new RemunerationIncomeTaxPayAsYouGoWithholding
                    {
                        PayrollPeriod = new PayrollPeriod
                        {
                            StartD = payEvntEmpView.PeriodStartDate,
                            EndD = payEvntEmpView.PeriodEndDate,
                            PayrollEventFinalI = payEvntEmpView.FinalEventIndicator,
                        },						

                        IndividualNonBusiness = payEvntEmpView.InbPayeeGrossPayments == null && payEvntEmpView.InbPayeeCdepPaymentAmount == null && 
                        payEvntEmpView.InbPayeeTotalInbPaygwAmount == null && payEvntEmpView.InbPayeeExemptForeignIncomeAmount == null ? null : new IndividualNonBusiness
                        {
                            GrossA = payEvntEmpView.InbPayeeGrossPayments.Value,
                            CommunityDevelopmentEmploymentProjectA = payEvntEmpView.InbPayeeCdepPaymentAmount == null ? 0.00m : payEvntEmpView.InbPayeeCdepPaymentAmount.Value,
                            CommunityDevelopmentEmploymentProjectASpecified = payEvntEmpView.InbPayeeCdepPaymentAmount != null,
                            TaxWithheldA = payEvntEmpView.InbPayeeTotalInbPaygwAmount.Value,
                            ExemptForeignEmploymentIncomeA = payEvntEmpView.InbPayeeExemptForeignIncomeAmount == null ? 0.00m : payEvntEmpView.InbPayeeExemptForeignIncomeAmount.Value,
                            ExemptForeignEmploymentIncomeASpecified = payEvntEmpView.InbPayeeExemptForeignIncomeAmount != null 
                        },

                        VoluntaryAgreement = payEvntEmpView.PayeeVoluntaryAgreementGrossPayment == null && payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount == null ? null : new VoluntaryAgreement
                        {
                            GrossA = payEvntEmpView.PayeeVoluntaryAgreementGrossPayment.Value,
                            TaxWithheldA = payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount.Value
                        },

                        LabourHireArrangementPayment = payEvntEmpView.PsiPayeeLabourHireGrossPayment == null && payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount == null ? null : new LabourHireArrangementPayment
                        {
                            GrossA = payEvntEmpView.PsiPayeeLabourHireGrossPayment.Value,
                            TaxWithheldA = payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount.Value
                        },

                        SpecifiedByRegulationPayment = payEvntEmpView.PayeeOtherSpecifiedGrossPayments == null && payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount == null ? null : new SpecifiedByRegulationPayment
                        {
                            GrossA = payEvntEmpView.PayeeOtherSpecifiedGrossPayments.Value,
                            TaxWithheldA = payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount.Value
                        },

                        JointPetroleumDevelopmentAreaPayment = payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount == null && payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount == null && payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid == null ? null : new JointPetroleumDevelopmentAreaPayment
                        {
                            A = payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount.Value,
                            ForeignWithholdingA = payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid.Value,
                            TaxWithheldA = payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount.Value
                        },
                        WorkingHolidayMaker = payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment == null && payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount == null ? null : new WorkingHolidayMaker
                        {
                            GrossA = payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment.Value,
                            TaxWithheldA = payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount.Value
                        },
                        PaymentToForeignResident = payEvntEmpView.PayeeTotalFeiPaygwAmount == null && payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid == null&& payEvntEmpView.PayeeGrossPaymentsForeignEmployment == null? null : new PaymentToForeignResident
                        {
                            GrossA = payEvntEmpView.PayeeGrossPaymentsForeignEmployment.Value,
                            ForeignWithholdingA = payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid.Value,
                            TaxWithheldA = payEvntEmpView.PayeeTotalFeiPaygwAmount.Value
                        },
                        EmploymentTerminationPaymentCollection = etps.Count < 1 ? null : new EmploymentTerminationPayment[etps.Count],
                        UnusedAnnualOrLongServiceLeavePayment = payEvntEmpView.PayeeLumpSumPaymentA == null && payEvntEmpView.PayeeLumpSumPaymentB == null && 
                        payEvntEmpView.PayeeLumpSumPaymentD == null && payEvntEmpView.PayeeLumpSumPaymentE == null ? null : new UnusedAnnualOrLongServiceLeavePayment
                        {
                            LumpSumPaymentA = payEvntEmpView.PayeeLumpSumPaymentA == null ? null : new LumpSumPaymentA
                            {
                                LumpSumAC = payEvntEmpView.PayeeLumpSumPaymentAType,
                                LumpSumAA = payEvntEmpView.PayeeLumpSumPaymentA.Value
                            },
                            LumpSumBA = payEvntEmpView.PayeeLumpSumPaymentB == null ? 0.00m : payEvntEmpView.PayeeLumpSumPaymentB.Value,
                            LumpSumBASpecified = payEvntEmpView.PayeeLumpSumPaymentB != null,
                            LumpSumDA = payEvntEmpView.PayeeLumpSumPaymentD == null ? 0.00m : payEvntEmpView.PayeeLumpSumPaymentD.Value,
                            LumpSumDASpecified = payEvntEmpView.PayeeLumpSumPaymentD != null,
                            LumpSumEA = payEvntEmpView.PayeeLumpSumPaymentE == null ? 0.00m : payEvntEmpView.PayeeLumpSumPaymentE.Value,
                            LumpSumEASpecified = payEvntEmpView.PayeeLumpSumPaymentE != null,
                        },
                        AllowanceCollection = allowanceItems.Count < 1 ? null : new Allowance[allowanceItems.Count],
                        DeductionCollection = deductionItems.Count < 1 ? null : new Deduction[deductionItems.Count],
                        SuperannuationContribution = new SuperannuationContribution
                        {
                            OrdinaryTimeEarningsA = payEvntEmpView.OteAmount == null ? 0.00m : payEvntEmpView.OteAmount.Value, 
                            OrdinaryTimeEarningsASpecified = payEvntEmpView.OteAmount != null,   
                            EmployerReportableA = payEvntEmpView.ReportableEmployerSuperContribution == null ? 0.00m : payEvntEmpView.ReportableEmployerSuperContribution.Value, 
                            EmployerReportableASpecified = payEvntEmpView.ReportableEmployerSuperContribution != null, 
                            EmployerContributionsSuperannuationGuaranteeA = payEvntEmpView.SuperGuaranteeAmount == null ? 0.00m : payEvntEmpView.SuperGuaranteeAmount.Value,                                                      
                            EmployerContributionsSuperannuationGuaranteeASpecified = true,
                        },

                        IncomeFringeBenefitsReportable = payEvntEmpView.PayeeRfbTaxableAmount == null && payEvntEmpView.PayeeRfbExemptAmount == null ? null : new IncomeFringeBenefitsReportable
                        {
                            TaxableIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbTaxableAmount == null ? 0.00m : payEvntEmpView.PayeeRfbTaxableAmount.Value,
                            TaxableIncomeFringeBenefitsReportableASpecified = payEvntEmpView.PayeeRfbTaxableAmount != null,
                            ExemptIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbExemptAmount == null ? 0.00m : payEvntEmpView.PayeeRfbExemptAmount.Value,
                            ExemptIncomeFringeBenefitsReportableASpecified = payEvntEmpView.PayeeRfbExemptAmount != null,
                        },
                    },

                    Onboarding = tfnd == null && studentLoan == null && taxOffsetClaim == null ? null : new Onboarding
                    {
                        TFND = tfnd,

                        StudentLoan = studentLoan,

                        TaxOffsetClaim = taxOffsetClaim,

                        Declaration = new PayEvntEmp.Declaration
                        {
                            SignatoryIdentifierT = payEvntEmpView.PayeeDeclarerIdentifier,
                            SignatureD = payEvntEmpView.PayeeDeclarationDate.Value,
                            StatementAcceptedI = payEvntEmpView.PayeeDeclarationAcceptanceIndicator == true
                        },
                    }
                },
            };

            // The end date is set after construction because it belongs to the EmployerConditions
            // created above; that object exists whenever PayeeCessationDate is non-null, since
            // either date causes it to be built.
            if (payEvntEmpView.PayeeCessationDate != null)
            {
                payEvntEmpPayload.Payee.EmployerConditions.EmploymentEndD = payEvntEmpView.PayeeCessationDate.Value;
                payEvntEmpPayload.Payee.EmployerConditions.EmploymentEndDSpecified = true;
            }

            PayEvnt0002EmpEtpView etp;
            // Fills the pre-sized array by index in list order; every ETP row must have its date
            // and three amounts present, otherwise .Value throws.
            if (etps.Count >= 1)
            {
                for (int i = 0; i < etps.Count; i++)
                {
                    etp = etps[i];
                    payEvntEmpPayload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.EmploymentTerminationPaymentCollection[i] =
                    new EmploymentTerminationPayment
                    {
                        TypeC = etp.EtpCode,
                        PaymentRecordPaymentEffectiveD = etp.PayeeEtpPaymentDate.Value,
                        SuperannuationTaxFreeComponentA = etp.PayeeTerminationPaymentTaxFreeComponent.Value,
                        SuperannuationEmploymentTerminationTaxableComponentTotalA = etp.PayeeTerminationPaymentTaxableComponent.Value,
                        TaxWithheldA = etp.PayeeTotalEtpPaygwAmount.Value
                    };
                }
            }

            PayEvnt0002EmpAllowanceItemView allowanceItem;
            // Index i of the array matches index i of allowanceItems; each amount must be present.
            if (allowanceItems.Count >= 1)
            {
                for (int i = 0; i < allowanceItems.Count; i++)
                {
                    allowanceItem = allowanceItems[i];
                    payEvntEmpPayload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.AllowanceCollection[i] =
                    new Allowance
                    {
                        TypeC = allowanceItem.AllowanceType,
                        OtherAllowanceTypeDe = allowanceItem.OtherAllowanceType,
                        IndividualNonBusinessEmploymentAllowancesA = allowanceItem.PayeeAllowanceAmount.Value
                    };
                }
            }

            PayEvnt0002EmpDeductionItemView deductionItem;
            // Same index-by-index fill for deductions; each deduction amount must be present.
            if (deductionItems.Count >= 1)
            {
                for (var i = 0; i < deductionItems.Count; i++)
                {
                    deductionItem = deductionItems[i];
                    payEvntEmpPayload.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.DeductionCollection[i] =
                    new Deduction
                    {
                        TypeC = deductionItem.DeductionType,
                        A = deductionItem.PayeeDeductionAmount.Value
                    };
                }
            }

            return payEvntEmpPayload;
        }
        #endregion

    }
}
