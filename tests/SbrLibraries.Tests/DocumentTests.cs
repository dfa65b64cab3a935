/*
 * Checks the pay event document code. It covers PAYEVNT and PAYEVNTEMP XML built from view models
 * in the 0003 and 0004 formats, the JSON lodge payload that wraps them, the AagCrypt round trip,
 * and the mapping from gateway payload status to header status. Event0003 and Employee0003 supply
 * fully populated views. Xml0003 and XmlEmp0003 run a view through the payload generator and
 * serializer and parse the result, so assertions find elements by namespace and local name through
 * Value. Query wraps a JSON Data fragment in a Success response to test how BatchLodgeQueryResult
 * derives its status and error lists.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using WebApiViewModels.Utils;
using Xunit;
using Status = SbrConnectUtilsLib.AagEnums.AagPayloadStatus;
using Header = WebApiViewModels.Utils.SbrEnums.SbrHeaderStatus;

namespace SbrLibraries.Tests
{
    /// <summary>V2: PAYEVNT/PAYEVNTEMP XML, the AAG lodge JSON, AagCrypt and the gateway status map.</summary>
    public class DocumentTests
    {
        /// <summary>
        /// Every element lookup combines one of these namespaces with a local name, so an element
        /// written in any other namespace would not be found.
        /// </summary>
        static readonly XNamespace Evt = "http://www.sbr.gov.au/ato/payevnt", Emp = "http://www.sbr.gov.au/ato/payevntemp";

        /// <summary>
        /// The amounts carry three decimals so the tests can see how the XML rounds them, and the
        /// ABN contains spaces that the XML output must strip.
        /// </summary>
        static PayEvnt0003View Event0003() => new PayEvnt0003View
        {
            idPayEvnt = 17, BmsId = "BMS-1", PayerAbn = "51 824 753 556", PayerOrganisationName = "Acme Pty Ltd", PayerContactName = "Jo Payer",
            PayerEmailAddress = "pay@acme.test", PayerAddressLine1 = "1 Main St", PayerSuburbOrTown = "Sydney", PayerStateOrTerritory = "NSW", PayerPostcode = "2000", PayerCountryCode = "au",
            PayUpdateDate = new DateTime(2024, 7, 12), PayeeRecordCount = 1, RunDateTimeStamp = new DateTime(2024, 7, 12, 9, 30, 0, DateTimeKind.Utc), SubmissionId = "SUB-17",
            PayerTotalPaygwAmount = 250.005m, PayerTotalATOGrossPayments = 1234.567m, RpPayerDeclarerIdentifier = "Jo Payer", RpPayerDeclarationDate = new DateTime(2024, 7, 12), RpPayerDeclarationAcceptanceIndicator = true
        };

        /// <summary>
        /// The TFN contains spaces, the gross amount has three decimals, and the residency status
        /// is expected verbatim in the XML.
        /// </summary>
        static PayEvnt0003EmpView Employee0003() => new PayEvnt0003EmpView
        {
            idPayEvntEmp = 301, PayeeTFN = "123 456 782", PayeePayrollID = "E001", PayeeFamilyName = "Smith", PayeeFirstName = "Ann", PayeeDayofBirth = 3, PayeeMonthofBirth = 4, PayeeYearofBirth = 1990,
            PayeeAddressLine1 = "2 High St", PayeeSuburbOrTown = "Parramatta", PayeeStateOrTerritory = "NSW", PayeePostcode = "2150", PayeeCountryCode = "au", PayeeEmailAddress = "ann@home.test",
            PayeeCommencementDate = new DateTime(2020, 1, 6), PeriodStartDate = new DateTime(2024, 7, 1), PeriodEndDate = new DateTime(2024, 7, 7),
            InbPayeeGrossPayments = 1234.567m, InbPayeeTotalInbPaygwAmount = 250m, OteAmount = 1200m, SuperGuaranteeAmount = 138m,
            TfndPayeeResidencyStatus = "Resident", TfndPayeeEmploymentTypeCode = "F", PayeeDeclarationAcceptanceIndicator = true
        };

        /// <summary>
        /// Passing true for isUpdate asks the generator for an update event;
        /// UpdateEventLeavesOutTheTotals checks that the totals block is then absent.
        /// </summary>
        static XElement Xml0003(PayEvnt0003View view, bool isUpdate) =>
            XElement.Parse(SbrUtils.SerializeToString(typeof(PAYEVNT0003), SbrUtils.GeneratePayEvntPayloadDb(view, isUpdate), PAYEVNT0003NameSpaces.GetNameSpaces()));

        /// <summary>
        /// Only the allowance list varies between callers; the ETP and deduction lists are always
        /// empty here.
        /// </summary>
        static XElement XmlEmp0003(PayEvnt0003EmpView view, List<PayEvnt0003EmpAllowanceItemView> allowances) =>
            XElement.Parse(SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003), SbrUtils.GeneratePayEvntEmpPayloadDb(view, new List<PayEvnt0003EmpEtpView>(), allowances, new List<PayEvnt0003EmpDeductionItemView>()), PAYEVNTEMP0003NameSpaces.GetNameSpaces()));

        /// <summary>
        /// Single throws unless exactly one matching descendant exists, so every use also asserts
        /// that the element occurs once.
        /// </summary>
        static string Value(XElement root, XNamespace ns, string name) => root.Descendants(ns + name).Single().Value;

        [Fact]
        public void PayEvent0003BuildsXmlAndLodgeJson()
        {
            var parent = Xml0003(Event0003(), false);
            var child = XmlEmp0003(Employee0003(), new List<PayEvnt0003EmpAllowanceItemView> { new PayEvnt0003EmpAllowanceItemView { AllowanceType = "CD", PayeeAllowanceAmount = 12.345m } });
            Assert.Equal(Evt + "PAYEVNT", parent.Name);
            Assert.Equal("51824753556", Value(parent, Evt, "AustralianBusinessNumberId"));
            // Amounts are written with two decimals, consistent with rounding half to even:
            // 250.005 becomes 250.00, while 1234.567 becomes 1234.57 on the next line.
            Assert.Equal("250.00", Value(parent, Evt, "PayAsYouGoWithholdingTaxWithheldA"));
            Assert.Equal("1234.57", Value(parent, Evt, "TotalGrossPaymentsWithholdingA"));
            // The UTC run timestamp is written with a Z suffix and no fraction of a second.
            Assert.Equal("2024-07-12T09:30:00Z", Value(parent, Evt, "MessageTimestampGenerationDt"));
            Assert.Equal(Emp + "PAYEVNTEMP", child.Name);
            // The spaces in the TFN are removed.
            Assert.Equal("123456782", Value(child, Emp, "TaxFileNumberId"));
            // The lookup is scoped to IndividualNonBusiness, so Single sees only that block's
            // GrossA.
            Assert.Equal("1234.57", Value(child.Descendants(Emp + "IndividualNonBusiness").Single(), Emp, "GrossA"));
            // The allowance of 12.345 becomes 12.34, again a half rounded to the even digit.
            Assert.Equal("12.34", Value(child, Emp, "IndividualNonBusinessEmploymentAllowancesA"));
            Assert.Equal("Resident", Value(child, Emp, "ResidencyTaxPurposesPersonStatusC"));

            // The parent XML and one child go into the lodge JSON, with document id 17 for the
            // parent and 301 for the child. The remaining arguments land in MessageInfo and
            // VendorInfo, as checked below, and the form name comes out as payevnt.
            var json = JObject.Parse(AagPayloadHelper.CreateLodgePayload(parent.ToString(), new List<string> { child.ToString() }, 17, new List<int> { 301 }, 2020, "Submit", "Bms", "Vendor", "1.0", "PID", "SSID", "ABN", "51824753556"));
            Assert.Equal("payevnt|2020|Submit", $"{json["MessageInfo"]["Form"]}|{json["MessageInfo"]["Year"]}|{json["MessageInfo"]["Action"]}");
            Assert.Equal("SSID|ABN|51824753556", $"{json["VendorInfo"]["SoftwareSubscriptionId"]}|{json["VendorInfo"]["OwnerRole"]}|{json["VendorInfo"]["BusinessId"]}");
            var payloads = json["Batch"][0]["PayloadList"];
            // A child's document id is the parent id, a dot and the child id, so here it is
            // 17.301; the Location values used in QueryResultsReachTheNamesTheControllersTest
            // follow the same form.
            Assert.Equal(new[] { "Main PAYEVNT 17", "Schedule PAYEVNTEMP 17.301" }, payloads.Select(p => $"{p["Type"]} {p["PayloadName"]} {p["DocumentId"]}"));
            // The child XML is carried into the JSON unchanged, as a string.
            Assert.Equal(child.ToString(), (string)payloads[1]["ClientGeneratedPayload"]);
        }

        [Fact]
        public void PayEvent0004BuildsXml()
        {
            var view = new PayEvnt0004View { BmsId = "BMS-4", PayerAbn = "51 824 753 556", PayerBranchCode = 1, PayerOrganisationName = "Acme", PayerCountryCode = "AU", RunDateTimeStamp = new DateTime(2024, 7, 12, 0, 0, 0, DateTimeKind.Utc), PayerTotalPaygwAmount = 10.555m, PayerTotalGrossPaymentsAmount = 100m };
            // The 0004 format goes through its own SbrUtilsPAYEVNT0004 generator and serializer
            // rather than SbrUtils.
            var parent = XElement.Parse(SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNT0004), SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(view, false), PAYEVNT0004NameSpaces.GetNameSpaces()));
            Assert.Equal(Evt + "PAYEVNT", parent.Name);
            // 10.555 becomes 10.56.
            Assert.Equal("10.56", Value(parent, Evt, "PayAsYouGoWithholdingTaxWithheldA"));
            // The integer branch code 1 is written as the text 1.
            Assert.Equal("1", Value(parent, Evt, "OrganisationDetailsOrganisationBranchC"));

            var stream = new PayEvnt0004EmpIncomeStreamItem
            {
                PayEvnt0004EmpIncomeStreamView = new PayEvnt0004EmpIncomeStreamView { IncomeStreamTypeCode = "SAW", GrossAmount = 1000.125m, PaygwAmount = 200m },
                PayEvnt0004EmpPaidLeaveViewList = new List<PayEvnt0004EmpPaidLeaveView> { new PayEvnt0004EmpPaidLeaveView { PaidLeaveTypeCode = "O", PaidLeavePaymentAmount = 76.004m } },
                PayEvnt0004EmpAllowanceItemViewList = new List<PayEvnt0004EmpAllowanceItemView>(), PayEvnt0004EmpSalarySacrificeViewList = new List<PayEvnt0004EmpSalarySacrificeView>(),
                PayEvnt0004EmpLumpSumPaymentViewList = new List<PayEvnt0004EmpLumpSumPaymentView>(), PayEvnt0004EmpEtpViewList = new List<PayEvnt0004EmpEtpView>()
            };
            // The view sets no email address; the last assertion of this test checks that no
            // ElectronicContact element is produced.
            var emp = new PayEvnt0004EmpView { PayeeTFN = "123 456 782", PayeePayrollID = "E001", PayeeFamilyName = "Smith", PayeePostcode = "9999", PayeeStateOrTerritory = "OTH", PayeeCountryCode = "au", EmploymentBasisCode = "F", PeriodStartDate = new DateTime(2024, 7, 1), PeriodEndDate = new DateTime(2024, 7, 7) };
            var child = XElement.Parse(SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNTEMP0004), SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(emp, new List<PayEvnt0004EmpDeductionItemView>(),
                new List<PayEvnt0004EmpRfbView>(), new List<PayEvnt0004EmpSuperEntitlementYtdView> { new PayEvnt0004EmpSuperEntitlementYtdView { SuperEntitlementTypeCode = "L", SuperEntitlementAmount = 50m } },
                new List<PayEvnt0004EmpIncomeStreamItem> { stream }), PAYEVNTEMP0004NameSpaces.GetNameSpaces()));
            Assert.Equal(Emp + "PAYEVNTEMP", child.Name);
            // 1000.125 becomes 1000.12, yet PaygwAmount 200 stays 200 and the super amount below
            // stays 50, so whole amounts are not padded to two decimals.
            Assert.Equal("SAW|1000.12|200", $"{Value(child, Emp, "IncomeStreamTypeC")}|{Value(child, Emp, "GrossA")}|{Value(child, Emp, "IncomeTaxPayAsYouGoWithholdingTaxWithheldA")}");
            // 76.004 becomes 76.00.
            Assert.Equal("76.00", Value(child.Descendants(Emp + "PaidLeave").Single(), Emp, "PaymentA"));
            Assert.Equal("50", Value(child, Emp, "EmployerContributionsYearToDateA"));
            Assert.Equal("F", Value(child, Emp, "PaymentBasisC"));
            Assert.Empty(child.Descendants(Emp + "ElectronicContact"));
        }

        // A 0004 employee view with no cessation date (still employed) and no tax offset passes its own rules.
        [Fact]
        public void CurrentEmployee0004ViewIsValid()
        {
            var emp = new PayEvnt0004EmpView { PayeeFamilyName = "Smith", PayeeCommencementDate = new DateTime(2020, 1, 6), PeriodStartDate = new DateTime(2024, 7, 1), PeriodEndDate = new DateTime(2024, 7, 7) };
            var results = new List<ValidationResult>();
            // Passing true to TryValidateObject checks every validation attribute, not only
            // Required; the joined error messages become the failure text.
            Assert.True(Validator.TryValidateObject(emp, new ValidationContext(emp), results, true), string.Join("; ", results.Select(r => r.ErrorMessage)));
        }

        [Fact]
        public void UpdateEventLeavesOutTheTotals()
        {
            // In both formats, an update event drops IncomeTaxAndRemuneration, while the 0004
            // Payroll element is still written exactly once.
            Assert.Empty(Xml0003(Event0003(), true).Descendants(Evt + "IncomeTaxAndRemuneration"));
            var view = new PayEvnt0004View { PayerAbn = "1", PayerCountryCode = "au", RunDateTimeStamp = DateTime.UtcNow, PayerTotalPaygwAmount = 1m };
            var xml = XElement.Parse(SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNT0004), SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(view, true), PAYEVNT0004NameSpaces.GetNameSpaces()));
            Assert.Empty(xml.Descendants(Evt + "IncomeTaxAndRemuneration"));
            Assert.Single(xml.Descendants(Evt + "Payroll"));
        }

        [Fact]
        public void EmployeeWithNoOptionalElements()
        {
            // Only the minimum fields are set: no TFN, birth date, email, employment dates or
            // amounts. The postcode is 9999 and the state is OTH.
            var xml = XmlEmp0003(new PayEvnt0003EmpView { PayeePayrollID = "E9", PayeeFamilyName = "Nobody", PayeePostcode = "9999", PayeeStateOrTerritory = "OTH", PayeeCountryCode = "nz", PeriodStartDate = DateTime.Today, PeriodEndDate = DateTime.Today },
                new List<PayEvnt0003EmpAllowanceItemView>());
            // With postcode 9999 and state OTH, neither PostcodeT nor StateOrTerritoryC is
            // written, along with every other optional block listed here.
            foreach (var name in new[] { "PersonDemographicDetails", "ElectronicContact", "EmploymentStartD", "EmploymentEndD", "IndividualNonBusiness", "AllowanceCollection", "Onboarding", "PostcodeT", "StateOrTerritoryC", "EmployerReportableA" })
                Assert.Empty(xml.Descendants(Emp + name));
            // OrdinaryTimeEarningsA is still written, as 0, when no amount is set, and the country
            // code keeps its lower-case nz.
            Assert.Equal("0|nz", Value(xml, Emp, "OrdinaryTimeEarningsA") + "|" + Value(xml, Emp, "CountryC"));
            // An address with no state and no country code leaves both out.
            xml = XmlEmp0003(new PayEvnt0003EmpView { PayeePayrollID = "E8", PayeeFamilyName = "Abroad", PeriodStartDate = DateTime.Today, PeriodEndDate = DateTime.Today }, new List<PayEvnt0003EmpAllowanceItemView>());
            Assert.Empty(xml.Descendants(Emp + "StateOrTerritoryC").Concat(xml.Descendants(Emp + "CountryC")));
        }

        [Fact]
        public void AagCryptRoundTripsASecret()
        {
            // The encrypted text differs from its input, and Base64AndDecrypt restores the input
            // exactly.
            var sealedText = AagCrypt.EncryptAndBase64("client-secret-1");
            Assert.NotEqual("client-secret-1", sealedText);
            Assert.Equal("client-secret-1", AagCrypt.Base64AndDecrypt(sealedText));
            // A whitespace-only secret encrypts to an empty string, and an empty string decrypts
            // to an empty string.
            Assert.Equal("", AagCrypt.EncryptAndBase64("  "));
            Assert.Equal("", AagCrypt.Base64AndDecrypt(""));
        }

        /// <summary>
        /// Several gateway statuses share one header status: submitted and pending both map to
        /// Submitted, and a lodgement error and a workflow exception both map to SubmissionError.
        /// </summary>
        [Theory]
        [InlineData(Status.LodgementSubmitted, Header.Submitted)]
        [InlineData(Status.Ato_Pending, Header.Submitted)]
        [InlineData(Status.Ato_Success, Header.AtoSuccess)]
        [InlineData(Status.Ato_Failed_Partial, Header.AtoPartiallyAccepted)]
        [InlineData(Status.Ato_Failed_Full, Header.AtoRejected)]
        [InlineData(Status.Aag_Failed_InvalidData, Header.InvalidData)]
        [InlineData(Status.Gen_LodgementError, Header.SubmissionError)]
        [InlineData(Status.WorkflowException, Header.SubmissionError)]
        public void StatusMapGivesTheHeaderStatus(Status gateway, Header header)
        {
            Assert.Equal(header, AagEnums.MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus(gateway));
        }

        [Fact]
        public void HeaderStatusNumbersKeepTheStoredValues()
        {
            // 0, 5 and 7 are read back as outstanding (polled); 10 is the data error.
            Assert.Equal(new[] { 0, 0, 5, 5, 5, 7, 7, 7, 10 }, new[] { Header.Created, Header.Uploaded, Header.Submitted, Header.InProcess, Header.SbrConnected, Header.Failed, Header.PendingResponse, Header.Sent, Header.PoorData }.Select(h => (int)h));
            var polled = new[] { 0, 5, 7 };
            // Each final status must have a number outside 0, 5 and 7, or a finished lodgement
            // would be read back as outstanding.
            foreach (var final in new[] { Header.AtoSuccess, Header.AtoRejected, Header.SubmissionError, Header.ResponseReceived, Header.SbrConnectError, Header.UnknownError, Header.StpInformationError })
                Assert.DoesNotContain((int)final, polled);
        }

        /// <summary>
        /// The Data text is spliced into the JSON unquoted, so passing null yields a response whose
        /// Data is null.
        /// </summary>
        static BatchLodgeQueryResult Query(string data) =>
            new BatchLodgeQueryResult(JsonConvert.DeserializeObject<BatchLodgeQueryResponse>("{\"Result\":\"Success\",\"Data\":" + data + "}"));

        [Fact]
        public void QueryResultsReachTheNamesTheControllersTest()
        {
            // A FAILED ATO status with Partial maximum severity. Location 17 refers to the payer
            // and 17.301 to an employee, which is how the two error lists are split.
            var partial = Query("{\"RequestState\":\"SUCCESS\",\"AtoResponse\":{\"Status\":\"FAILED\",\"ResponseSummary\":[{\"Message\":\"Payer wrong\",\"Location\":\"17\"},{\"Message\":\"TFN wrong\",\"Location\":\"17.301\"}],\"RawResponse\":[\"<tns:MaximumSeverity.Code>Partial</tns:MaximumSeverity.Code>\"]}}");
            // Both comparisons must hold, so Warnings and ProcessedWithErrors name the same status
            // value; the same applies to Error and Ato_Failed_Full below.
            Assert.True(partial.Status == Status.Warnings && partial.Status == Status.ProcessedWithErrors);
            Assert.Equal("Payer wrong|TFN wrong", partial.EmployerErrorList.Single().Message + "|" + partial.EmployeeErrorList.Single().Message);
            // The employee id is the part after the dot in a location, so 17.301 gives 301.
            Assert.Equal(301, BatchLodgeQueryResponseHelper.GetEmployeeFromLocation(partial.EmployeeErrorList[0].Location));

            var full = Query("{\"AtoResponse\":{\"Status\":\"FAILED\",\"RawResponse\":[\"<tns:MaximumSeverity.Code>Error</tns:MaximumSeverity.Code>\"]}}");
            Assert.True(full.Status == Status.Error && full.Status == Status.Ato_Failed_Full);
            Assert.True(Query("{\"AtoResponse\":{\"Status\":\"SUCCESS\"}}").Status == Status.Success);
            Assert.True(Query("{\"AtoResponse\":{\"Status\":\"PENDING\"}}").Status == Status.Pending);
            Assert.Equal(Status.Aag_Failed_InvalidData, Query("{\"RequestState\":\"FAILED_INVALIDDATA\"}").Status);
            // Null Data yields Aag_Failed_UnknownError.
            Assert.Equal(Status.Aag_Failed_UnknownError, Query("null").Status);

            // An unknown gateway status is asked for again.
            var unknown = Query("{\"AtoResponse\":{\"Status\":\"SOMETHING_NEW\"}}");
            Assert.Equal(Status.Aag_Pending_ReceiptIdReceived, unknown.Status);
            // It maps to Submitted, which keeps the header among the polled values.
            Assert.Equal(Header.Submitted, AagEnums.MapAccessAtoGatewayStatusToGalnoMexSbrHeaderStatus(unknown.Status));
            // A location without a dot, such as the payer's 17, is rejected with
            // ArgumentException.
            Assert.Throws<ArgumentException>(() => BatchLodgeQueryResponseHelper.GetEmployeeFromLocation("17"));
        }
    }
}
