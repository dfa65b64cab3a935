/*
 * Exercises EvlaVo's lodgement controllers against a fresh SQLite file for each test, so no test
 * sees another's writes. NewDb runs the schema script and then the data script into a uniquely
 * named temp file and returns a context that points at it. The payload tests parse the JSON or
 * delimited XML a controller returns and compare single element values. The save tests call a
 * controller and then read the stored columns back through Scalar on a separate connection. The
 * password test loads the controllers in a second app domain whose config file holds a changed
 * key, so that setting can differ from this domain's own configuration.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using EvlaVo;
using EvlaVo.Controllers;
using Mono.Data.Sqlite;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SbrConnectUtilsLib;
using WebApiViewModels.SuperChoice;
using Xunit;

namespace EvlaVo.Tests
{
    /// <summary>
    /// The FenteVik halves of the lodgement jobs, through EvlaVo's controllers as SbrConnectLib's
    /// workflows call them, on a stand-in database made from the schema script and testdata.sql
    /// (header 1 = 0003 pay event 1, employees 11 and 12; header 2 = 0004 pay event 2, employees
    /// 21 and 22).
    /// </summary>
    public class EvlaVoTests
    {
        /// <summary>
        /// The folder of the test assembly: the SQL scripts are read from here, and the wrong-key
        /// app domain uses it as its base so it can load this assembly.
        /// </summary>
        private static string Here => Path.GetDirectoryName(typeof(EvlaVoTests).Assembly.Location);

        private static FenteVikDbContext NewDb()
        {
            // A new GUID in the name gives each call its own database file, so tests can run in
            // any order without sharing rows; nothing here deletes the file afterwards.
            string file = Path.Combine(Path.GetTempPath(), "FenteVik-" + Guid.NewGuid().ToString("N") + ".mdb");
            using (var con = new SqliteConnection("Data Source=" + file))
            {
                con.Open();
                // The schema script must run before the data script because the inserts need the
                // tables it creates; each whole script is sent as one command.
                foreach (var script in new[] { "schema.sql", "testdata.sql" })
                    using (var cmd = new SqliteCommand(File.ReadAllText(Path.Combine(Here, script)), con))
                        cmd.ExecuteNonQuery();
            }
            // The context carries only the file path, so every controller built from it works on
            // this one file.
            return new FenteVikDbContext { WePayrollDbFullName = file };
        }

        /// <summary>
        /// Opens a new connection for every query so the read sees what the controllers wrote, and
        /// returns the first column of the first row; SQLite integers come back as long, which is
        /// why the assertions compare with values such as 5L.
        /// </summary>
        private static object Scalar(FenteVikDbContext ctx, string sql)
        {
            using (var con = new SqliteConnection("Data Source=" + ctx.WePayrollDbFullName))
            {
                con.Open();
                using (var cmd = new SqliteCommand(sql, con))
                {
                    var v = cmd.ExecuteScalar();
                    // A database NULL becomes a C# null so that Assert.Null can check columns that
                    // were never set.
                    return v is DBNull ? null : v;
                }
            }
        }

        /// <summary>
        /// Matches on the local name only, so an element's namespace prefix doesn't matter; every
        /// matching element is returned in document order, which lets an assert check both the
        /// value and that it occurs only once.
        /// </summary>
        private static List<string> Values(string xml, string localName) =>
            XDocument.Parse(xml).Descendants().Where(e => e.Name.LocalName == localName).Select(e => e.Value).ToList();

        /// <summary>
        /// Maps each payload of the first batch from its document id to its XML text; ToDictionary
        /// throws on a repeated id, so a duplicated document fails the test at this point.
        /// </summary>
        private static Dictionary<string, string> LodgeDocuments(string json) =>
            JObject.Parse(json)["Batch"][0]["PayloadList"].ToDictionary(p => (string)p["DocumentId"], p => (string)p["ClientGeneratedPayload"]);

        [Fact]
        public void AagLodgePayload0003_HoldsThePayEventAndBothEmployees()
        {
            var ctx = NewDb();
            string json = new WeAagController0003(ctx).GetPayEvnt0003BySbrHeaderId(1, false, "FenteVik", "9.1", "Vendor", "P1", "SSID-1", "11222333444");

            var docs = LodgeDocuments(json);
            // Document ids are the header id for the parent and the header id, a dot and the
            // employee id for each child: header 1 with employees 11 and 12 gives 1, 1.11 and
            // 1.12.
            Assert.Equal(new[] { "1", "1.11", "1.12" }, docs.Keys.ToArray());
            Assert.Equal(2018, (int)JObject.Parse(json)["MessageInfo"]["Year"]);
            // Contains rather than Equal, because it allows the element to occur more than once in
            // the parent document.
            Assert.Contains("51824753556", Values(docs["1"], "AustralianBusinessNumberId"));
            Assert.Equal(new[] { "Nguyen" }, Values(docs["1.11"], "FamilyNameT"));
            Assert.Equal(new[] { "Smith" }, Values(docs["1.12"], "FamilyNameT"));
            // Values are compared as the text written into the XML, so an allowance of 45.5 must
            // appear exactly as 45.5, with no trailing zeros.
            Assert.Equal(new[] { "45.5" }, Values(docs["1.11"], "IndividualNonBusinessEmploymentAllowancesA"));
            Assert.Equal(new[] { "1800" }, Values(docs["1.11"], "GrossA"));
        }

        [Fact]
        public void AagLodgePayload0004_HoldsThePayEventAndBothEmployees()
        {
            var ctx = NewDb();
            string json = new WeAagController0004(ctx).GetPayEvnt0004BySbrHeaderId(2, false, "FenteVik", "9.1", "Vendor", "P1", "SSID-1", "11222333444");

            var docs = LodgeDocuments(json);
            Assert.Equal(new[] { "2", "2.21", "2.22" }, docs.Keys.ToArray());
            Assert.Equal(2020, (int)JObject.Parse(json)["MessageInfo"]["Year"]);
            Assert.Contains("51824753556", Values(docs["2"], "AustralianBusinessNumberId"));
            Assert.Equal(new[] { "Nguyen" }, Values(docs["2.21"], "FamilyNameT"));
            Assert.Equal(new[] { "1850" }, Values(docs["2.21"], "GrossA"));
            Assert.Equal(new[] { "203.5" }, Values(docs["2.21"], "EmployerContributionsYearToDateA"));
            Assert.Equal(new[] { "212.4" }, Values(docs["2.22"], "PaymentA"));
        }

        [Fact]
        public void SuperChoicePayloads_DelimitTheParentAndEachEmployee()
        {
            var ctx = NewDb();
            // Both controllers read the same database: the 0003 payload comes from header 1 and
            // the 0004 payload from header 2.
            string p3 = new WeSuperChoiceController(ctx).GetPayEvnt003BySbrHeaderId(1, false);
            string p4 = new WeSuperChoiceController0004(ctx).GetPayEvnt0004BySbrHeaderId(2, false);

            // In this layout each parent's document id gets a .0 suffix and every child names its
            // parent through RelatedDocumentID; StartsWith checks that the parent delimiter comes
            // first.
            Assert.StartsWith("<Record_Delimiter DocumentID=\"1.0\" DocumentType=\"PARENT\"", p3);
            Assert.Contains("<Record_Delimiter DocumentID=\"1.12\" DocumentType=\"CHILD\" DocumentName=\"PAYEVNTEMP\" RelatedDocumentID=\"1.0\"/>", p3);
            Assert.Contains("Harbour Joinery Pty Ltd", p3);
            Assert.StartsWith("<Record_Delimiter DocumentID=\"2.0\" DocumentType=\"PARENT\"", p4);
            Assert.Contains("<Record_Delimiter DocumentID=\"2.22\" DocumentType=\"CHILD\"", p4);
            Assert.Contains("145.75", p4);
        }

        [Fact]
        public void SaveResponseToSbrHeader_UpdatesTheHeaderAndAddsAConnectionRow()
        {
            var ctx = NewDb();
            // The AAG save takes a status, two texts, the request and response JSON and a receipt
            // id; the asserts below show the response JSON lands on the connection row and the
            // receipt on the header.
            new WeAagController0004(ctx).SaveResponseToSbrHeader(2, AagEnums.AagPayloadStatus.LodgementSubmitted, "Lodged", "Lodgement submitted", "{\"p\":1}", "{\"r\":1}", "RCPT-77");
            // The SuperChoice save gets only a message status: the header's Response holds the
            // status name in title case, while the serialised response kept in XbrlResponse still
            // holds the raw enum name.
            new WeSuperChoiceController(ctx).SaveResponseToSbrHeader(1, new payrollReportingResponse { messageStatus = messageStatus.OUTBOUND_MESSAGE_END }, "<payload/>");

            Assert.Equal(5L, Scalar(ctx, "SELECT Status FROM SbrHeader WHERE Id = 2"));
            Assert.Equal("RCPT-77", Scalar(ctx, "SELECT ReceiptId FROM SbrHeader WHERE Id = 2"));
            Assert.Equal("{\"r\":1}", Scalar(ctx, "SELECT XbrlResponse FROM SbrConnection WHERE SbrHeaderId = 2"));
            Assert.Equal(5L, Scalar(ctx, "SELECT ConnectionStatus FROM SbrConnection WHERE SbrHeaderId = 2"));
            Assert.Equal(7L, Scalar(ctx, "SELECT Status FROM SbrHeader WHERE Id = 1"));
            Assert.Equal("Outbound Message End", Scalar(ctx, "SELECT Response FROM SbrHeader WHERE Id = 1"));
            Assert.Contains("OUTBOUND_MESSAGE_END", (string)Scalar(ctx, "SELECT XbrlResponse FROM SbrConnection WHERE SbrHeaderId = 1"));
        }

        [Fact]
        public void SaveExceptionToSbrHeader_MarksTheHeaderFailedAndLogsTheAttempt()
        {
            var ctx = NewDb();
            // The first call fails header 2; the second names header 99, which the data script
            // does not create, and must write nothing.
            new WeAagController0004(ctx).SaveExceptionToSbrHeader(2, "BAD_REQUEST", "INVALID_PAYLOAD", "{\"p\":1}");
            new WeAagController0004(ctx).SaveExceptionToSbrHeader(99, "BAD_REQUEST", "INVALID_PAYLOAD", "{}");

            Assert.Equal(10L, Scalar(ctx, "SELECT Status FROM SbrHeader WHERE Id = 2"));
            // Error codes are stored in title case with underscores turned into spaces, so
            // BAD_REQUEST becomes Bad Request and INVALID_PAYLOAD becomes Invalid Payload.
            Assert.Equal("Bad Request", Scalar(ctx, "SELECT Response FROM SbrHeader WHERE Id = 2"));
            Assert.Equal("Invalid Payload", Scalar(ctx, "SELECT DetailedResponse FROM SbrConnection WHERE SbrHeaderId = 2"));
            Assert.Equal("{\"p\":1}", Scalar(ctx, "SELECT XbrlRequest FROM SbrConnection WHERE SbrHeaderId = 2"));
            // A single connection row in the whole table proves that the call for the missing
            // header added none.
            Assert.Equal(1L, Scalar(ctx, "SELECT COUNT(*) FROM SbrConnection"));
        }

        [Fact]
        public void AagSaveResponseToPayEvent_SavesEmployerAndEmployeeMessages()
        {
            var ctx = NewDb();
            // The JSON holds one response whose ATO status is FAILED, with three summary entries:
            // one located at PAYEVNT for the employer and two located at document 2.22 for
            // employee 22.
            var response = JsonConvert.DeserializeObject<BatchLodgeQueryResponse>(
                "{\"Result\":\"Success\",\"Data\":{\"RequestState\":\"SUCCESS\",\"ReceiptId\":\"R1\",\"AtoResponse\":{\"Status\":\"FAILED\"," +
                "\"RawResponse\":[\"<tns:MaximumSeverity.Code>Partial</tns:MaximumSeverity.Code>\"],\"ResponseSummary\":[" +
                "{\"Message\":\"Payer branch unknown\",\"Location\":\"PAYEVNT\"}," +
                "{\"Message\":\"TFN invalid\",\"Location\":\"2.22\"},{\"Message\":\"Birth date invalid\",\"Location\":\"2.22\"}]}}}");

            new WeAagController0004(ctx).SaveResponseToPayEvent(2, new BatchLodgeQueryResult(response));

            Assert.Equal("Payer branch unknown", Scalar(ctx, "SELECT ErrorMessage FROM Stp2PayEvnt WHERE Id = 2"));
            // Two messages for the same employee are joined with CRLF, and an employee without a
            // message keeps a NULL column rather than an empty string.
            Assert.Equal("TFN invalid\r\nBirth date invalid", Scalar(ctx, "SELECT ErrorMessage FROM Stp2PayEvntEmp WHERE Id = 22"));
            Assert.Null(Scalar(ctx, "SELECT ErrorMessage FROM Stp2PayEvntEmp WHERE Id = 21"));
        }

        [Fact]
        public void SuperChoiceSaveResponseToPayEvent_SavesEmployerAndEmployeeMessages()
        {
            var ctx = NewDb();
            // The employer error carries only a detailed description and the employee error only a
            // short one, so each kind of text must be picked up; the employee is matched by
            // documentID, 1.12 being employee 12 of header 1.
            var response = new payrollReportingResponse
            {
                messageStatus = messageStatus.OUTBOUND_MESSAGE_WARNING,
                employer = new payrollReportingResponseEmployer { payrollReportingEmployerErrors = new[] { new payrollReportingErrorDetail { errorCode = "E1", detailedDescription = "cvc-type.3.1.3: ABN &quot;x&quot; is invalid" } } },
                employees = new[] { new payrollReportingResponseEmployee { documentID = "1.12", payrollReportingEmployeeErrors = new[] { new payrollReportingErrorDetail { errorCode = "E9", shortDescription = "TFN missing" } } } }
            };

            new WeSuperChoiceController(ctx).SaveResponseToPayEvent(1, response);

            // The saved employer message has the validator's code prefix removed and its escaped
            // quotes decoded.
            Assert.Equal("ABN \"x\" is invalid", Scalar(ctx, "SELECT ErrorMessage FROM EmpPayEvnt WHERE Id = 1"));
            Assert.Equal("TFN missing", Scalar(ctx, "SELECT ErrorMessage FROM EmpPayEvntEmp WHERE Id = 12"));
        }

        [Fact]
        public void Export_MarksTheHeaderExportedAndWritesTheMessageOnThePayEvent()
        {
            var ctx = NewDb();
            // The header is marked through the SuperChoice save with EXPORTED_FOR_SUBMISSION, then
            // the AAG controller writes the export message on the pay event row of the same
            // header.
            new WeSuperChoiceController0004(ctx).SaveResponseToSbrHeader(2, new payrollReportingResponse { messageStatus = messageStatus.EXPORTED_FOR_SUBMISSION }, "<payload/>");
            new WeAagController0004(ctx).SavePayEvntExportMsgToPayEvent(2, "PAYEVNT EXPORTED");

            Assert.Equal(11L, Scalar(ctx, "SELECT Status FROM SbrHeader WHERE Id = 2"));
            Assert.Equal("PAYEVNT EXPORTED", Scalar(ctx, "SELECT ErrorMessage FROM Stp2PayEvnt WHERE Id = 2"));
        }

        [Fact]
        public void MissingHeader_IsRefusedBeforeAnyPayEventWrite()
        {
            var ctx = NewDb();
            // Header 99 does not exist, so the save must throw before touching any pay event row;
            // the last assert checks that header 2's row was not written either.
            var ex = Assert.Throws<ArgumentException>(() => new WeAagController0004(ctx).SavePayEvntExportMsgToPayEvent(99, "PAYEVNT EXPORTED"));
            Assert.Equal("The pay event was not found.", ex.Message);
            Assert.Throws<ArgumentException>(() => new WeSuperChoiceController0004(ctx).SaveResponseToPayEvent(99, new payrollReportingResponse()));
            Assert.Throws<NullReferenceException>(() => new WeSuperChoiceController(ctx).GetPayEvnt003BySbrHeaderId(99, false));
            Assert.Null(Scalar(ctx, "SELECT ErrorMessage FROM Stp2PayEvnt WHERE Id = 2"));
        }

        [Fact]
        public void WrongPasswordSetting_DoesNotOpenTheDatabase()
        {
            var ctx = NewDb();
            // A program whose config holds a wrong WeEncryptionKey: its own app domain and config file.
            var config = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            // Only the WeEncryptionKey value changes; every other setting is copied from this
            // domain's config, so the two domains differ in that one respect.
            config.Descendants("add").Single(e => (string)e.Attribute("key") == "WeEncryptionKey").SetAttributeValue("value", "NotTheKey");
            // The config is saved beside the database file, so it gets the same unique name and
            // temp folder.
            string configFile = ctx.WePayrollDbFullName + ".config";
            config.Save(configFile);
            // A new app domain reads its configuration from the file named in its setup, so code
            // there sees the changed key while this domain keeps the original.
            var domain = AppDomain.CreateDomain("WrongKey", null, new AppDomainSetup { ApplicationBase = Here, ConfigurationFile = configFile });
            try
            {
                // WrongKeyRun derives from MarshalByRefObject, so the call returns a proxy and its
                // methods run inside the other domain with that domain's settings.
                var run = (WrongKeyRun)domain.CreateInstanceAndUnwrap(typeof(WrongKeyRun).Assembly.FullName, typeof(WrongKeyRun).FullName);
                // With the wrong key the decrypted password is null, and the failure text when the
                // database is opened names the database password property.
                Assert.Null(run.Password());
                Assert.Contains("Jet OLEDB:Database Password", run.Open(ctx.WePayrollDbFullName));
            }
            finally
            {
                // Unloading in finally drops the domain even when an assert fails, so it doesn't
                // stay loaded for later tests.
                AppDomain.Unload(domain);
            }
            // Back in this domain the unchanged config still decrypts to the expected password,
            // which shows the changed key stayed inside the other domain.
            Assert.Equal("FenteVikDb2024", EvlaVo.Utils.ConfigurationHelper.GetDecryptedDbPassword());
        }
    }

    /// <summary>
    /// Runs inside the wrong-key domain and returns strings rather than throwing, so only plain
    /// values cross back to the test's domain.
    /// </summary>
    public class WrongKeyRun : MarshalByRefObject
    {
        public string Password() => EvlaVo.Utils.ConfigurationHelper.GetDecryptedDbPassword();

        public string Open(string dbFile)
        {
            try
            {
                // Building and disposing the controller is the step expected to fail; a failure
                // comes back as the exception's full text, inner exceptions included, so the
                // caller can search it.
                new WeSbrController(new FenteVikDbContext { WePayrollDbFullName = dbFile }).Dispose();
                return null;
            }
            catch (Exception e)
            {
                return e.ToString();
            }
        }
    }
}
