// Stand-in for the SuperChoice STP service (not the real service): the four endpoints 006_SbrConnectLib
// calls, under any base path (the stp.testUri / stp.liveUri settings):
//   GET  .../authenticateCredential   checks the Basic credentials and the identifying headers
//   POST .../payrollReporting         a Record_Delimiter-framed PAYEVNT + PAYEVNTEMP payload
//   POST .../payrollReportingUpdate   the same, for an update event
//   GET  .../payrollReportingResult   the result of the message named by X-Message-ID
// Every call needs "Authorization: Basic" with the user and password the stand-in was started with.
// A payload is split on its Record_Delimiter elements and each document is parsed; framing faults
// are refused at once (400, OUTBOUND_MESSAGE_FAILED). An accepted message is kept under its
// X-Message-ID (or under an id issued here when the caller sent none, returned in X-Message-ID) and
// answered OUTBOUND_MESSAGE_START; the result call then checks the documents received (payee count
// of the PAYEVNT against its PAYEVNTEMP documents, each payee's tax file number by the ATO check
// digit) and answers INBOUND_MESSAGE_END with the employer and per-employee errors found.
// Replies are payrollReportingResponse XML in http://stp.superchoice.com.au/integration/v1/stpResponse.
// Each payload received is written to the output folder as sc-<messageId>-<n>.xml.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace GatewayStandIn
{
    partial class Program
    {
        static readonly XNamespace StpResponse = "http://stp.superchoice.com.au/integration/v1/stpResponse";
        static string scUser, scPassword;
        static int scPayloadCount;

        class ScDocument
        {
            public string DocumentId, DocumentType, DocumentName, RelatedDocumentId;
            public XDocument Xml;
        }

        class ScMessage
        {
            public string Endpoint;
            public List<ScDocument> Documents;
        }

        static readonly Dictionary<string, ScMessage> scMessages = new Dictionary<string, ScMessage>();

        /// <summary>True when the Basic credentials are the ones the stand-in was started with; else answers 401.</summary>
        static bool ScAuthorised(HttpListenerContext context)
        {
            string auth = context.Request.Headers["Authorization"] ?? "";
            string given = null;
            if (auth.StartsWith("Basic "))
            {
                try { given = Encoding.ASCII.GetString(Convert.FromBase64String(auth.Substring(6).Trim())); }
                catch (FormatException) { }
            }
            if (scUser != null && given == scUser + ":" + scPassword)
                return true;
            string user = given == null ? "(none)" : given.Split(':')[0];
            Console.WriteLine($"SuperChoice: credentials refused for user {user} on {context.Request.Url.AbsolutePath}");
            ReplyText(context, 401, $"Credentials for user {user} were not accepted.");
            return false;
        }

        static void ReplyText(HttpListenerContext context, int status, string text)
        {
            byte[] body = Encoding.UTF8.GetBytes(text);
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/plain";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        static void ReplyScResponse(HttpListenerContext context, int status, string messageStatus,
            List<(string Code, string Short, string Detail)> employerErrors,
            Dictionary<string, List<string>> documentErrors,
            Dictionary<string, List<(string Code, string Short, string Detail)>> employees)
        {
            Func<(string Code, string Short, string Detail), string, XElement> detail = (e, name) => new XElement(StpResponse + name,
                new XElement(StpResponse + "errorCode", e.Code),
                new XElement(StpResponse + "shortDescription", e.Short),
                new XElement(StpResponse + "detailedDescription", e.Detail));
            var root = new XElement(StpResponse + "payrollReportingResponse",
                new XAttribute(XNamespace.Xmlns + "tns", StpResponse),
                new XElement(StpResponse + "messageStatus", messageStatus));
            if (employerErrors != null && employerErrors.Count > 0)
                root.Add(new XElement(StpResponse + "employer", new XElement(StpResponse + "payrollReportingEmployerErrors",
                    employerErrors.Select(e => detail(e, "payrollReportingEmployerError")))));
            if (documentErrors != null && documentErrors.Count > 0)
                root.Add(new XElement(StpResponse + "payrollReportingErrors", documentErrors.Select(d =>
                    new XElement(StpResponse + "payrollReportingError",
                        new XElement(StpResponse + "documentID", d.Key),
                        new XElement(StpResponse + "errors", d.Value.Select(e => new XElement(StpResponse + "error", e)))))));
            if (employees != null)
                root.Add(new XElement(StpResponse + "employees", employees.Select(emp =>
                    new XElement(StpResponse + "employee",
                        new XElement(StpResponse + "documentID", emp.Key),
                        new XElement(StpResponse + "payrollReportingEmployeeErrors", emp.Value.Select(e => detail(e, "payrollReportingEmployeeError")))))));
            byte[] body = Encoding.UTF8.GetBytes(new XDocument(new XDeclaration("1.0", "utf-8", null), root).Declaration + "\n" + root);
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/xml";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>The identifying headers every call carries; the names of those missing.</summary>
        static List<string> MissingScHeaders(HttpListenerContext context) =>
            new[] { "X-Client-ID", "X-Product-ID" }.Where(h => string.IsNullOrEmpty(context.Request.Headers[h])).ToList();

        /// <summary>GET authenticateCredential: 200 with no body when the credentials and headers are right.</summary>
        static void ScAuthenticateCredential(HttpListenerContext context, Match path)
        {
            if (!ScAuthorised(context)) return;
            var missing = MissingScHeaders(context);
            if (missing.Count > 0)
            {
                ReplyScResponse(context, 400, "OUTBOUND_MESSAGE_FAILED",
                    missing.Select(h => ("HEADER_MISSING", h + " is missing", "The request has no " + h + " header.")).ToList(), null, null);
                return;
            }
            Console.WriteLine($"SuperChoice: credentials of {scUser} accepted for client {context.Request.Headers["X-Client-ID"]}, product {context.Request.Headers["X-Product-ID"]}");
            context.Response.StatusCode = 200;
            context.Response.ContentLength64 = 0;
            context.Response.Close();
        }

        static void ScPayrollReporting(HttpListenerContext context, Match path) => ScSubmit(context, "payrollReporting");

        static void ScPayrollReportingUpdate(HttpListenerContext context, Match path) => ScSubmit(context, "payrollReportingUpdate");

        /// <summary>POST payrollReporting(Update): frames checked at once, the message kept for the result call.</summary>
        static void ScSubmit(HttpListenerContext context, string endpoint)
        {
            if (!ScAuthorised(context)) return;
            string payload = ReadBody(context);
            string messageId = context.Request.Headers["X-Message-ID"];
            if (string.IsNullOrWhiteSpace(messageId) || messageId == "0")
                messageId = Guid.NewGuid().ToString();
            // Unlike the real service, every payload, accepted or refused, is also written to the
            // output folder. The running counter keeps file names apart when one message id
            // arrives twice, and any character other than a letter, digit, dot, underscore or
            // hyphen becomes an underscore.
            string file = Path.Combine(outputFolder, $"sc-{Regex.Replace(messageId, "[^A-Za-z0-9._-]", "_")}-{++scPayloadCount}.xml");
            File.WriteAllText(file, payload);

            var employerErrors = MissingScHeaders(context).Select(h => ("HEADER_MISSING", h + " is missing", "The request has no " + h + " header.")).ToList();
            var documentErrors = new Dictionary<string, List<string>>();
            var documents = SplitRecords(payload, employerErrors, documentErrors);
            var parents = documents.Where(d => d.DocumentType == "PARENT").ToList();
            if (parents.Count != 1)
                employerErrors.Add(("PARENT_COUNT", "One PAYEVNT expected", $"The message holds {parents.Count} PARENT documents; exactly one PAYEVNT is required."));
            foreach (var d in documents)
            {
                var errors = new List<string>();
                string expectedName = d.DocumentType == "PARENT" ? "PAYEVNT" : d.DocumentType == "CHILD" ? "PAYEVNTEMP" : null;
                if (expectedName == null)
                    errors.Add($"DocumentType '{d.DocumentType}' is neither PARENT nor CHILD.");
                else if (d.DocumentName != expectedName)
                    errors.Add($"A {d.DocumentType} document must be named {expectedName}, not '{d.DocumentName}'.");
                if (d.Xml != null && d.DocumentName != null && d.Xml.Root.Name.LocalName != d.DocumentName)
                    errors.Add($"The document's root element is {d.Xml.Root.Name.LocalName}, its delimiter names {d.DocumentName}.");
                if (d.DocumentType == "CHILD" && parents.Count == 1 && d.RelatedDocumentId != parents[0].DocumentId)
                    errors.Add($"RelatedDocumentID '{d.RelatedDocumentId}' does not name the PARENT document '{parents[0].DocumentId}'.");
                if (documents.Count(o => o.DocumentId == d.DocumentId) > 1)
                    errors.Add($"DocumentID '{d.DocumentId}' is used more than once.");
                if (errors.Count > 0)
                    documentErrors[d.DocumentId ?? ""] = (documentErrors.TryGetValue(d.DocumentId ?? "", out var known) ? known : new List<string>()).Concat(errors).Distinct().ToList();
            }

            if (employerErrors.Count > 0 || documentErrors.Count > 0)
            {
                Console.WriteLine($"SuperChoice: {endpoint} message {messageId} refused ({employerErrors.Count} employer, {documentErrors.Count} document errors); stored in {file}");
                context.Response.Headers["X-Message-ID"] = messageId;
                ReplyScResponse(context, 400, "OUTBOUND_MESSAGE_FAILED", employerErrors, documentErrors, null);
                return;
            }
            // Nothing is passed on to the ATO. The message is only kept in this process's memory
            // until a payrollReportingResult call asks for it, and a resend under the same
            // X-Message-ID replaces it.
            scMessages[messageId] = new ScMessage { Endpoint = endpoint, Documents = documents };
            Console.WriteLine($"SuperChoice: {endpoint} message {messageId} accepted: {string.Join(", ", documents.Select(d => d.DocumentName + " " + d.DocumentId))}; stored in {file}");
            context.Response.Headers["X-Message-ID"] = messageId;
            ReplyScResponse(context, 200, "OUTBOUND_MESSAGE_START", null, null, null);
        }

        /// <summary>
        /// Splits the payload at each Record_Delimiter element; the text up to the next one is that
        /// record's XML document. Faults go to the employer or document error lists.
        /// </summary>
        static List<ScDocument> SplitRecords(string payload, List<(string, string, string)> employerErrors, Dictionary<string, List<string>> documentErrors)
        {
            var documents = new List<ScDocument>();
            var delimiters = Regex.Matches(payload, @"<Record_Delimiter\b[^>]*/>").Cast<Match>().ToList();
            if (delimiters.Count == 0 || payload.Substring(0, delimiters[0].Index).Trim().Length > 0)
                employerErrors.Add(("RECORD_DELIMITER", "Record_Delimiter expected", "The payload must start with a Record_Delimiter element before each document."));
            for (int i = 0; i < delimiters.Count; i++)
            {
                var delimiter = XElement.Parse(delimiters[i].Value);
                var document = new ScDocument
                {
                    DocumentId = (string)delimiter.Attribute("DocumentID"),
                    DocumentType = (string)delimiter.Attribute("DocumentType"),
                    DocumentName = (string)delimiter.Attribute("DocumentName"),
                    RelatedDocumentId = (string)delimiter.Attribute("RelatedDocumentID") ?? ""
                };
                int start = delimiters[i].Index + delimiters[i].Length;
                int end = i + 1 < delimiters.Count ? delimiters[i + 1].Index : payload.Length;
                try
                {
                    document.Xml = XDocument.Parse(payload.Substring(start, end - start).Trim());
                }
                catch (XmlException ex)
                {
                    documentErrors[document.DocumentId ?? ""] = new List<string> { "The document is not well-formed XML: " + ex.Message };
                }
                documents.Add(document);
            }
            return documents;
        }

        /// <summary>GET payrollReportingResult with X-Message-ID: the outcome of the checks on the documents received.</summary>
        static void ScPayrollReportingResult(HttpListenerContext context, Match path)
        {
            if (!ScAuthorised(context)) return;
            string messageId = context.Request.Headers["X-Message-ID"] ?? "";
            if (!scMessages.TryGetValue(messageId, out var message))
            {
                Console.WriteLine($"SuperChoice: result asked for unknown message '{messageId}'");
                ReplyText(context, 404, $"No message with X-Message-ID '{messageId}' was received.");
                return;
            }
            var parent = message.Documents.Single(d => d.DocumentType == "PARENT");
            var children = message.Documents.Where(d => d.DocumentType == "CHILD").ToList();
            var employerErrors = new List<(string, string, string)>();
            string count = parent.Xml.Descendants().FirstOrDefault(e => e.Name.LocalName == "InteractionRecordCt")?.Value;
            if (count == null)
                employerErrors.Add(("RECORD_COUNT", "Payee record count missing", "The PAYEVNT has no InteractionRecordCt."));
            else if (count.Trim() != children.Count.ToString())
                employerErrors.Add(("RECORD_COUNT", "Payee record count differs", $"The PAYEVNT states {count.Trim()} payee records but {children.Count} PAYEVNTEMP documents were received."));

            var employees = new Dictionary<string, List<(string Code, string Short, string Detail)>>();
            foreach (var child in children)
            {
                var errors = new List<(string, string, string)>();
                string tfn = child.Xml.Descendants().FirstOrDefault(e => e.Name.LocalName == "TaxFileNumberId")?.Value;
                if (string.IsNullOrEmpty(tfn))
                    errors.Add(("TFN_MISSING", "Tax file number missing", "The payee has no TaxFileNumberId."));
                else if (!ValidTfn(tfn))
                    errors.Add(("TFN_INVALID", "Tax file number invalid", $"The payee's tax file number {tfn} fails the check digit."));
                employees[child.DocumentId] = errors;
            }
            Console.WriteLine($"SuperChoice: result of {message.Endpoint} message {messageId}: {employerErrors.Count} employer errors, " +
                $"{employees.Count(e => e.Value.Count > 0)} of {employees.Count} employees with errors");
            ReplyScResponse(context, 200, "INBOUND_MESSAGE_END", employerErrors, null, employees);
        }

        /// <summary>Nine digits whose weighted sum (1,4,3,7,5,8,6,9,10) is a multiple of 11, or one of the ATO's stated placeholders.</summary>
        static bool ValidTfn(string tfn)
        {
            if (!Regex.IsMatch(tfn, "^[0-9]{9}$")) return false;
            if (new[] { "000000000", "111111111", "333333333", "444444444", "987654321" }.Contains(tfn)) return true;
            int[] weights = { 1, 4, 3, 7, 5, 8, 6, 9, 10 };
            return tfn.Select((c, i) => (c - '0') * weights[i]).Sum() % 11 == 0;
        }
    }
}
