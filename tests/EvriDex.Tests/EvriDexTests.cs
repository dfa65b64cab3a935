/*
 * Runs EvriDex.exe end to end against the gateway program GatewayStandIn.exe. A shared fixture
 * starts that program under Mono on a free loopback port, rewrites every loopback URL in
 * EvriDex.exe.config to use that port, and gives each test a new folder holding its own database.
 * Each test then starts EvriDex.exe in that folder with command-line options, waits for it to
 * exit, and checks the exit code, the event log text, the files the gateway saved, the lines it
 * printed and the rows left in the database. The fixture is built once for the test class, so all
 * tests share one gateway process and one output queue; Dispose kills the process and deletes the
 * work folder.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Xml.Linq;
using Mono.Data.Sqlite;
using Xunit;

namespace EvriDex.Tests
{
    /// <summary>
    /// Starts the gateway stand-in (with SuperChoice login details) on a free port and points the
    /// URL settings of EvriDex.exe.config (beside the test assembly) at it. Run starts EvriDex.exe
    /// under Mono as a user would, in a folder holding a FenteVik database made from the schema.
    /// </summary>
    public class GatewayFixture : IDisposable
    {
        /// <summary>
        /// Handed to the gateway when it starts and reused in the tests' Login options, so runs
        /// with this pair are accepted and the wrong-password case is refused.
        /// </summary>
        public const string ScUser = "fv-payroll", ScPassword = "sc-secret";
        public readonly string BinDir = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// Everything the fixture and the tests create lives under this one unique folder, so
        /// Dispose can remove all of it with a single recursive delete.
        /// </summary>
        public readonly string WorkDir = Path.Combine(Path.GetTempPath(), "evridex-tests-" + Guid.NewGuid().ToString("N"));
        public string ReceivedDir => Path.Combine(WorkDir, "gateway");
        /// <summary>
        /// Filled by a background reader with every line the gateway prints after the first; it is
        /// a concurrent queue because the reader and the tests use it from different threads.
        /// </summary>
        public readonly ConcurrentQueue<string> StandInOutput = new ConcurrentQueue<string>();
        readonly Process standIn;

        public GatewayFixture()
        {
            Directory.CreateDirectory(WorkDir);
            // Binding to port 0 lets the system choose a free port, which is released at once so
            // the gateway can bind it.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            // The received folder is quoted because the temp path may contain spaces; Received
            // later looks in that folder for what the gateway saved.
            standIn = Process.Start(new ProcessStartInfo("mono", $"GatewayStandIn.exe {port} mail-client mail-secret \"{ReceivedDir}\" {ScUser} {ScPassword}")
            {
                WorkingDirectory = BinDir, UseShellExecute = false, RedirectStandardOutput = true
            });
            try
            {
                // ReadLine waits until the gateway prints its first line, so the config is
                // rewritten and tests start only after it reports that it is listening.
                Assert.StartsWith("GatewayStandIn listening", standIn.StandardOutput.ReadLine());
                // Standard output is drained for the life of the process; without a reader a full
                // pipe could block the gateway, and the tests search these lines to see what it
                // accepted.
                Task.Run(() => { string line; while ((line = standIn.StandardOutput.ReadLine()) != null) StandInOutput.Enqueue(line); });

                string configPath = Path.Combine(BinDir, "EvriDex.exe.config");
                var config = XDocument.Load(configPath);
                // Only settings whose value begins with a loopback http URL are changed: the port
                // is replaced and the path after it is kept.
                foreach (var add in config.Descendants("add").Where(e => ((string)e.Attribute("value")).StartsWith("http://127.0.0.1:")))
                    add.SetAttributeValue("value", Regex.Replace((string)add.Attribute("value"), @"^http://127\.0\.0\.1:\d+/", $"http://127.0.0.1:{port}/"));
                // The config is overwritten in place, so EvriDex.exe started from BinDir reads the
                // new port on every run.
                config.Save(configPath);
            }
            catch
            {
                // If anything fails after the process has started, it is killed before rethrowing,
                // since no fixture object exists for Dispose to clean up.
                standIn.Kill();
                throw;
            }
        }

        /// <summary>A new folder holding FenteVik.mdb made from schema.sql and testdata.sql.</summary>
        public string NewDatabase()
        {
            // Each database gets its own folder because EvriDex is given only the file name
            // FenteVik.mdb and is started in this folder.
            string dir = Path.Combine(WorkDir, "run-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            using (var con = new SqliteConnection("Data Source=" + Path.Combine(dir, "FenteVik.mdb")))
            {
                con.Open();
                foreach (var script in new[] { "schema.sql", "testdata.sql" })
                    using (var cmd = new SqliteCommand(File.ReadAllText(Path.Combine(BinDir, script)), con))
                        cmd.ExecuteNonQuery();
            }
            return dir;
        }

        /// <summary>
        /// Returns every row as an object array in column order; integers come back as long and
        /// text as string, which the tests compare directly.
        /// </summary>
        public List<object[]> Query(string dir, string sql)
        {
            var rows = new List<object[]>();
            using (var con = new SqliteConnection("Data Source=" + Path.Combine(dir, "FenteVik.mdb")))
            {
                con.Open();
                using (var cmd = new SqliteCommand(sql, con))
                using (var reader = cmd.ExecuteReader())
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        reader.GetValues(row);
                        rows.Add(row);
                    }
            }
            return rows;
        }

        /// <summary>Runs EvriDex.exe in dir; returns its exit code and what it wrote to the event log.</summary>
        public (int ExitCode, string Log) Run(string dir, string arguments)
        {
            // Mono's local event log type writes entries as files under the given folder; a new
            // folder for each run keeps one run's log from mixing with another's.
            string logDir = Path.Combine(WorkDir, "eventlog-" + Guid.NewGuid().ToString("N"));
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(BinDir, "EvriDex.exe") + "\" " + arguments)
            {
                WorkingDirectory = dir, UseShellExecute = false
            };
            start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + logDir;
            using (var process = Process.Start(start))
            {
                // Two minutes is the limit: a run that hangs fails this assert instead of blocking
                // the test forever.
                Assert.True(process.WaitForExit(120000), "EvriDex did not exit");
                // No log folder means nothing was logged and gives an empty string; otherwise
                // every .log file below it is joined, so a message is found whichever file it went
                // into.
                string log = Directory.Exists(logDir) ? string.Concat(Directory.GetFiles(logDir, "*.log", SearchOption.AllDirectories).Select(File.ReadAllText)) : "";
                return (process.ExitCode, log);
            }
        }

        /// <summary>
        /// The files the gateway saved for one message id, oldest write first, so Last() is the
        /// newest; an empty array if the gateway has not yet created its folder.
        /// </summary>
        public string[] Received(string messageId) =>
            Directory.Exists(ReceivedDir) ? Directory.GetFiles(ReceivedDir, $"sc-{messageId}-*.xml").OrderBy(File.GetLastWriteTimeUtc).ToArray() : new string[0];

        public void Dispose()
        {
            // Waiting after the kill makes sure the process has gone before its working folder is
            // deleted.
            standIn.Kill();
            standIn.WaitForExit();
            Directory.Delete(WorkDir, true);
        }
    }

    public class EvriDexTests : IClassFixture<GatewayFixture>
    {
        readonly GatewayFixture gateway;

        public EvriDexTests(GatewayFixture gateway)
        {
            this.gateway = gateway;
        }

        /// <summary>The common options of a SuperChoice run on the FenteVik database in the run's folder.</summary>
        const string Sc = "/c 12 /i 34 /e test /dbtype FenteVik /dbname FenteVik.mdb /bmsname Fente Vik Payroll /bmsvendor Acme /bmsversion 2.1 /g SC";
        static readonly string Login = $"/u {GatewayFixture.ScUser} /p {GatewayFixture.ScPassword}";

        /// <summary>
        /// Every DocumentID of a record delimiter, in payload order, so one assert can check the
        /// parent and all child documents at once.
        /// </summary>
        static List<string> DocumentIds(string payload) =>
            Regex.Matches(payload, "<Record_Delimiter DocumentID=\"([^\"]*)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();

        [Fact]
        public void CredentialCheckAsksTheGateway()
        {
            string dir = gateway.NewDatabase();

            // Exit code 0 and the success message in the event log mean the gateway accepted the
            // credentials.
            var run = gateway.Run(dir, $"/sbr /o AuthenticateCredential {Sc} {Login}");
            Assert.Equal(0, run.ExitCode);
            Assert.Contains("AuthenticateCredential completed successfully", run.Log);

            // A wrong password exits with 4, logged as UnauthorisedError, and neither check leaves
            // a connection row.
            run = gateway.Run(dir, $"/sbr /o AuthenticateCredential {Sc} /u {GatewayFixture.ScUser} /p wrong");
            Assert.Equal(4, run.ExitCode);
            Assert.Contains("completed with exit code UnauthorisedError", run.Log);
            Assert.Empty(gateway.Query(dir, "SELECT Id FROM SbrConnection"));
        }

        [Fact]
        public void UpdateIsPostedAndTheAnswerSaved()
        {
            string dir = gateway.NewDatabase();

            var run = gateway.Run(dir, $"/sbr /o StpProcess /s 2 {Sc} {Login}");

            Assert.Equal(0, run.ExitCode);
            // The gateway printed that it accepted message FV-MSG-2, and the last file it saved
            // under that id is the payload it received.
            Assert.Contains(gateway.StandInOutput, l => l.Contains("payrollReportingUpdate message FV-MSG-2 accepted"));
            string received = File.ReadAllText(gateway.Received("FV-MSG-2").Last());
            Assert.Equal(new[] { "1.0", "1.11", "1.12" }, DocumentIds(received));
            // Everything before the first employee delimiter is the parent document, which for
            // this header must not hold the payroll totals.
            Assert.DoesNotContain("IncomeTaxAndRemuneration", received.Substring(0, received.IndexOf("DocumentID=\"1.11\"")));
            var header = gateway.Query(dir, "SELECT Status, Response FROM SbrHeader WHERE Id = 2").Single();
            Assert.Equal(new object[] { 5L, "Outbound Message Start" }, header);
            var connection = gateway.Query(dir, "SELECT ConnectionStatus, XbrlRequest, XbrlResponse FROM SbrConnection WHERE SbrHeaderId = 2").Single();
            Assert.Equal(5L, connection[0]);
            // The request kept on the connection row must equal, character for character, what the
            // gateway received.
            Assert.Equal(received, connection[1]);
            Assert.Contains("OUTBOUND_MESSAGE_START", (string)connection[2]);
        }

        [Fact]
        public void PollSavesTheResultOnHeaderAndEmployees()
        {
            string dir = gateway.NewDatabase();
            // The first run for header 1 sends the message; the second run with the same options
            // polls for its answer.
            Assert.Equal(0, gateway.Run(dir, $"/sbr /o StpProcess /s 1 {Sc} {Login}").ExitCode);
            Assert.Equal(5L, gateway.Query(dir, "SELECT Status FROM SbrHeader WHERE Id = 1").Single()[0]);

            var run = gateway.Run(dir, $"/sbr /o StpProcess /s 1 {Sc} {Login}");

            Assert.Equal(0, run.ExitCode);
            Assert.Contains(gateway.StandInOutput, l => l.Contains("result of payrollReporting message FV-MSG-1: 0 employer errors, 1 of 2 employees with errors"));
            Assert.Equal(new object[] { 14L, "Inbound Message End" }, gateway.Query(dir, "SELECT Status, Response FROM SbrHeader WHERE Id = 1").Single());
            // Each run adds a connection row, so ordering by Id lists the send and then the poll,
            // each with its own status.
            Assert.Equal(new object[] { 5L, 14L }, gateway.Query(dir, "SELECT ConnectionStatus FROM SbrConnection WHERE SbrHeaderId = 1 ORDER BY Id").Select(r => r[0]));
            var employees = gateway.Query(dir, "SELECT Id, ErrorMessage FROM EmpPayEvntEmp ORDER BY Id");
            // After a poll an employee without errors gets an empty string, not NULL, while the
            // other gets the gateway's message text.
            Assert.Equal("", employees[0][1]);
            Assert.Equal("The payee's tax file number 123456789 fails the check digit.", employees[1][1]);

            // A header with a final answer is not polled again.
            Assert.Equal(1, gateway.Run(dir, $"/sbr /o StpProcess /s 1 {Sc} {Login}").ExitCode);
        }

        [Fact]
        public void ExportWritesThePayloadWithoutTheGateway()
        {
            string dir = gateway.NewDatabase();
            // The count of files the gateway has saved so far; the end of the test checks it is
            // unchanged, which shows the export never reached the gateway.
            int received = Directory.Exists(gateway.ReceivedDir) ? Directory.GetFiles(gateway.ReceivedDir).Length : 0;

            // /f names the export file, which is written in the run's working folder.
            var run = gateway.Run(dir, $"/sbr /o StpProcess /s 2 /f export.xml {Sc} {Login}");

            Assert.Equal(0, run.ExitCode);
            string payload = File.ReadAllText(Path.Combine(dir, "export.xml"));
            Assert.Equal(new[] { "1.0", "1.11", "1.12" }, DocumentIds(payload));
            Assert.Contains("<tns:IndividualNonBusiness", payload);   // the PAYEVNTEMP 0003 layout
            Assert.Contains("Nguyen", payload);
            // Header 2 is an update (PAYEVNT0003U): its PAYEVNT leaves the payroll totals out; a submit keeps them.
            Assert.DoesNotContain("IncomeTaxAndRemuneration", payload.Substring(0, payload.IndexOf("DocumentID=\"1.11\"")));
            // Header 1 is exported to a second file in the same folder for comparison with header
            // 2's parent document.
            Assert.Equal(0, gateway.Run(dir, $"/sbr /o StpProcess /s 1 /f export1.xml {Sc} {Login}").ExitCode);
            Assert.Contains("IncomeTaxAndRemuneration", File.ReadAllText(Path.Combine(dir, "export1.xml")));
            // The connection row records the export together with the exact payload written to the
            // file.
            Assert.Equal(new object[] { "Exported For Submission", payload },
                gateway.Query(dir, "SELECT Response, XbrlRequest FROM SbrConnection WHERE SbrHeaderId = 2").Single());
            Assert.Equal(received, Directory.Exists(gateway.ReceivedDir) ? Directory.GetFiles(gateway.ReceivedDir).Length : 0);

            // A file that cannot be written exits 11; the header keeps the error, not an export mark.
            string failed = gateway.NewDatabase();
            // The missing subfolder makes the file write fail; the run exits with 11 and the
            // header's Response holds the exception message in title case.
            Assert.Equal(11, gateway.Run(failed, $"/sbr /o StpProcess /s 2 /f missing/export.xml {Sc} {Login}").ExitCode);
            Assert.StartsWith("Could Not Find A Part Of The Path", (string)gateway.Query(failed, "SELECT Response FROM SbrHeader WHERE Id = 2").Single()[0]);
            Assert.DoesNotContain(gateway.Query(failed, "SELECT Response FROM SbrConnection"), r => (string)r[0] == "Exported For Submission");
        }

        [Fact]
        public void WrongParametersExitWithCodeOne()
        {
            string dir = gateway.NewDatabase();
            // Each case pairs an argument line with the text the event log must contain, and every
            // case must exit with code 1.
            var cases = new[]
            {
                // a required option (the client id) missing
                ($"/sbr /o StpProcess /s 1 {Sc.Replace("/c 12 ", "")} {Login}", "Invalid command line parameters"),
                // an unknown gateway
                ($"/sbr /o StpProcess /s 1 {Sc.Replace("/g SC", "/g Fax")} {Login}", "Invalid command line parameters"),
                // SuperChoice without login details
                ($"/sbr /o StpProcess /s 1 {Sc} /u {GatewayFixture.ScUser}", "the SuperChoice gateway requires login details"),
                // the Access gateway (either spelling) without id1/id2
                ($"/sbr /o StpProcess /s 1 {Sc.Replace("/g SC", "/g Access")} /abn 51824753556 /cmndbserver sql1 /cmndbname Common /id1 a", "The Access ATO gateway requires values for id1, id2."),
                ($"/sbr /o AuthenticateCredential {Sc.Replace("/g SC", "/g AAG")} /cmndbserver sql1 /cmndbname Common", "The Access ATO gateway requires values for id1, id2."),
            };
            // All cases share one database, and the final check shows that none of them wrote a
            // connection row.
            foreach (var (arguments, message) in cases)
            {
                var run = gateway.Run(dir, arguments);
                Assert.Equal(1, run.ExitCode);
                Assert.Contains(message, run.Log);
            }
            Assert.Empty(gateway.Query(dir, "SELECT Id FROM SbrConnection"));
        }
    }
}
