/*
 * Runs LorreNex.exe end to end under Mono against a separate token-issuing process. GatewayFixture
 * is shared by every test in LorreNexTests through IClassFixture. It starts GatewayStandIn.exe on
 * a free loopback port, drains that process's standard output on a background task, and rewrites
 * the SignInAuthority setting in LorreNex.exe.config to point at that port, so the fixture must
 * exist before any Run. Each Run starts LorreNex.exe in WorkDir with its own event-log folder and
 * returns the exit code with the logged text. StandInPrinted polls the captured output to confirm
 * that a token request arrived.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Xunit;

namespace LorreNex.Tests
{
    /// <summary>
    /// Starts the gateway stand-in on a free port and points LorreNex.exe.config (beside the test
    /// assembly) at it; Run starts LorreNex.exe under Mono as a user would.
    /// </summary>
    public class GatewayFixture : IDisposable
    {
        /// <summary>
        /// These are passed to the token process on its command line and reused by the tests as the
        /// -c and -s values; the wrong-secret case depends on that process knowing only this pair.
        /// </summary>
        public const string ClientId = "lorrenex-client", ClientSecret = "lorrenex-secret";
        public readonly string BinDir = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// A fresh folder per fixture keeps payslip.txt, the gateway output path and the event logs
        /// apart from other runs; Dispose deletes it recursively.
        /// </summary>
        public readonly string WorkDir = Path.Combine(Path.GetTempPath(), "lorrenex-tests-" + Guid.NewGuid().ToString("N"));
        readonly Process standIn;
        readonly StringBuilder output = new StringBuilder();

        public GatewayFixture()
        {
            Directory.CreateDirectory(WorkDir);
            // The probe listener is started and stopped at once, only to learn a free port number
            // to hand to the child process.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            standIn = Process.Start(new ProcessStartInfo("mono", $"GatewayStandIn.exe {port} {ClientId} {ClientSecret} \"{Path.Combine(WorkDir, "gateway-out")}\"")
            {
                WorkingDirectory = BinDir, UseShellExecute = false, RedirectStandardOutput = true
            });
            // ReadLine blocks until the child's first line, so Run never starts LorreNex before
            // the token endpoint reports it is listening; any other first line fails the fixture.
            Assert.StartsWith("GatewayStandIn listening", standIn.StandardOutput.ReadLine());
            // Draining the rest of standard output keeps the child from stalling on a full pipe.
            // Appends happen under the output lock, which StandInPrinted also takes before
            // reading.
            Task.Run(() =>
            {
                for (string line; (line = standIn.StandardOutput.ReadLine()) != null;)
                    lock (output) output.AppendLine(line);
            });

            string configPath = Path.Combine(BinDir, "LorreNex.exe.config");
            var config = XDocument.Load(configPath);
            // Single throws unless exactly one add element has the key SignInAuthority. The config
            // file beside the test assembly is overwritten in place.
            config.Descendants("add").Single(e => (string)e.Attribute("key") == "SignInAuthority").SetAttributeValue("value", $"http://127.0.0.1:{port}/");
            config.Save(configPath);
        }

        /// <summary>Runs LorreNex.exe in WorkDir; returns its exit code and what it wrote to the event log.</summary>
        public (int ExitCode, string Log) Run(params string[] args)
        {
            // A new event-log folder per run keeps one run's log text out of the next run's
            // assertions.
            string logDir = Path.Combine(WorkDir, "eventlog-" + Guid.NewGuid().ToString("N"));
            // Each argument is wrapped in double quotes so a value containing spaces reaches
            // LorreNex as one argument.
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(BinDir, "LorreNex.exe") + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                WorkingDirectory = WorkDir, UseShellExecute = false
            };
            // With Mono's local event-log type, entries are written as files under this folder,
            // which is how the log is read back after the process exits.
            start.EnvironmentVariables["MONO_EVENTLOG_TYPE"] = "local:" + logDir;
            using (var process = Process.Start(start))
            {
                Assert.True(process.WaitForExit(60000), "LorreNex did not exit");
                // A missing folder means nothing was logged and gives an empty string; otherwise
                // the files at every depth are concatenated.
                string log = Directory.Exists(logDir) ? string.Concat(Directory.GetFiles(logDir, "*", SearchOption.AllDirectories).Select(File.ReadAllText)) : "";
                return (process.ExitCode, log);
            }
        }

        /// <summary>Whether the stand-in prints this line (one per token request) within 5 s.</summary>
        public bool StandInPrinted(string line)
        {
            // 50 tries 100 ms apart give the roughly 5 s window. Thread.Sleep sits in the loop's
            // increment, so it runs only after a failed check.
            for (int i = 0; i < 50; i++, Thread.Sleep(100))
                lock (output)
                    if (output.ToString().Contains(line)) return true;
            return false;
        }

        public void Dispose()
        {
            // The process is killed and awaited before WorkDir is deleted, because it writes its
            // output under that folder.
            standIn.Kill();
            standIn.WaitForExit();
            Directory.Delete(WorkDir, true);
        }
    }

    public class LorreNexTests : IClassFixture<GatewayFixture>
    {
        readonly GatewayFixture gateway;

        public LorreNexTests(GatewayFixture gateway)
        {
            this.gateway = gateway;
        }

        static string B64(string text) => Convert.ToBase64String(Encoding.UTF8.GetBytes(text));

        /// <summary>
        /// Shared arguments for every run: /advsend plus the -t, -c, -f and -r values. Each test
        /// appends the secret and message options it needs.
        /// </summary>
        static string[] Args(params string[] extra) => new[] { "/advsend", "-t", "tenant-1", "-c", GatewayFixture.ClientId, "-f", "payroll@example.com", "-r", "office@example.com" }.Concat(extra).ToArray();

        [Fact]
        public void AdvSendGetsTheTokenAndEndsAtTheMailLibraryLicenceRefusal()
        {
            // The attachment is written into WorkDir because Run starts LorreNex there, so the
            // relative name payslip.txt resolves.
            File.WriteAllText(Path.Combine(gateway.WorkDir, "payslip.txt"), "net pay 1234.56");

            // Subject and body are sent in Base64, which lets the non-ASCII subject and the
            // newline in the body each pass as a single argument.
            var (exitCode, log) = gateway.Run(Args("-s", GatewayFixture.ClientSecret, "--RecipientList", "anna@example.com", "ben@example.com",
                "--CcList", "carl@example.com", "-j", B64("Pay slip – März"), "-b", B64("Hello,\nyour pay slip is attached."), "-a", "payslip.txt", "-v"));

            // Exit code 3 together with both log lines shows that the token step succeeded and the
            // send then failed on the mail library's licence check.
            Assert.Equal(3, exitCode);
            Assert.True(gateway.StandInPrinted($"token issued to client {GatewayFixture.ClientId} (tenant tenant-1)"));
            Assert.Contains("Succesfully got an access token", log);
            Assert.Contains("Unable to send email: an exception occurred - The licence code \"YOUR-EASENDMAIL-LICENCE-KEY\" is not valid", log);
        }

        [Fact]
        public void ErrorPathsExitWithTheirCodes()
        {
            // A required option (the client secret) is missing: parameter error.
            var run = gateway.Run(Args("--RecipientList", "anna@example.com"));
            Assert.Equal(1, run.ExitCode);
            Assert.Contains("ClientSecret", run.Log);

            // The subject is not Base64: exception.
            run = gateway.Run(Args("-s", GatewayFixture.ClientSecret, "--RecipientList", "anna@example.com", "-j", "not base64!"));
            // Exit code 2 marks the exception path, as distinct from 3 for a send that fails.
            Assert.Equal(2, run.ExitCode);

            // No recipient: send failed in validation.
            run = gateway.Run(Args("-s", GatewayFixture.ClientSecret));
            // A validation failure shares exit code 3 with other send failures, so only the log
            // text tells them apart.
            Assert.Equal(3, run.ExitCode);
            Assert.Contains("The following properties must be set: RecipientList", run.Log);

            // Wrong client secret: the sign-in refuses the token.
            run = gateway.Run(Args("-s", "wrong-secret", "--RecipientList", "anna@example.com"));
            Assert.Equal(3, run.ExitCode);
            // The secret is refused at sign-in, which ends the run with code 3 before any mail is
            // attempted.
            Assert.Contains("failed to get access token", run.Log);
        }
    }
}
