// Stand-in for the EASendMail mail library (not the real library): only the members that
// 008_LorreNex (OAuthEmailService.OAuthSendEmail) calls, written from that caller. It sends
// through the Graph API only: SendMail POSTs the Graph sendMail JSON message to the server URL
// with the password as bearer token. The licence code is kept as given and checked nowhere.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace EASendMail
{
    public enum ServerProtocol { SMTP, ExchangeGraphApi }

    public enum SmtpAuthType { XOAUTH2 }

    public enum SmtpConnectType { ConnectSTARTTLS }

    public class MailAddress
    {
        /// <summary>Takes "a@b.c" or "Name &lt;a@b.c&gt;".</summary>
        public MailAddress(string address)
        {
            int lt = address.IndexOf('<'), gt = address.LastIndexOf('>');
            Address = (lt >= 0 && gt > lt ? address.Substring(lt + 1, gt - lt - 1) : address).Trim();
        }

        public string Address { get; }
    }

    public class SmtpMail
    {
        readonly string licenceCode;
        readonly List<string> attachments = new List<string>();

        public SmtpMail(string licenceCode)
        {
            this.licenceCode = licenceCode;
        }

        public MailAddress From { get; set; }
        public MailAddress ReplyTo { get; set; }
        public List<string> To { get; } = new List<string>();
        public List<string> Cc { get; } = new List<string>();
        public List<string> Bcc { get; } = new List<string>();
        public string Subject { get; set; }
        public string TextBody { get; set; }

        public void AddAttachment(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException("Attachment not found.", path);
            attachments.Add(path);
        }

        static JArray Recipients(IEnumerable<string> addresses) =>
            new JArray(addresses.Select(a => new JObject { ["emailAddress"] = new JObject { ["address"] = new MailAddress(a).Address } }));

        /// <summary>The Graph sendMail request body for this message.</summary>
        internal string ToGraphJson()
        {
            var message = new JObject
            {
                ["subject"] = Subject ?? "",
                ["body"] = new JObject { ["contentType"] = "Text", ["content"] = TextBody ?? "" },
                ["from"] = new JObject { ["emailAddress"] = new JObject { ["address"] = From?.Address } },
                ["toRecipients"] = Recipients(To),
                ["ccRecipients"] = Recipients(Cc),
                ["bccRecipients"] = Recipients(Bcc),
                ["replyTo"] = Recipients(ReplyTo == null ? new string[0] : new[] { ReplyTo.Address }),
                ["attachments"] = new JArray(attachments.Select(path => new JObject
                {
                    ["@odata.type"] = "#microsoft.graph.fileAttachment",
                    ["name"] = Path.GetFileName(path),
                    ["contentType"] = "application/octet-stream",
                    ["contentBytes"] = Convert.ToBase64String(File.ReadAllBytes(path))
                }))
            };
            return new JObject { ["message"] = message, ["saveToSentItems"] = true }.ToString();
        }
    }

    public class SmtpServer
    {
        public SmtpServer(string server)
        {
            Server = server;
        }

        public string Server { get; set; }
        public ServerProtocol Protocol { get; set; }
        public SmtpAuthType AuthType { get; set; }
        public SmtpConnectType ConnectType { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
    }

    public class SmtpClient
    {
        /// <summary>The exchange of the last SendMail, one line per step.</summary>
        public string SmtpConversation { get; private set; } = "";

        public void SendMail(SmtpServer server, SmtpMail mail)
        {
            if (server.Protocol != ServerProtocol.ExchangeGraphApi)
                throw new NotSupportedException("Only ServerProtocol.ExchangeGraphApi is supported by this stand-in.");
            var log = new StringBuilder();
            log.Append("POST " + server.Server + "\n");
            log.Append("User: " + server.User + "\n");
            log.Append("Password: " + server.Password + "\n");
            byte[] body = Encoding.UTF8.GetBytes(mail.ToGraphJson());
            var request = (HttpWebRequest)WebRequest.Create(server.Server);
            request.Method = "POST";
            request.ContentType = "application/json";
            request.Headers[HttpRequestHeader.Authorization] = "Bearer " + server.Password;
            try
            {
                using (Stream stream = request.GetRequestStream())
                    stream.Write(body, 0, body.Length);
                log.Append("> " + body.Length + " bytes of message JSON\n");
                using (var response = (HttpWebResponse)request.GetResponse())
                    log.Append("< " + (int)response.StatusCode + " " + response.StatusDescription + "\n");
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse response)
            {
                string text = new StreamReader(response.GetResponseStream()).ReadToEnd();
                log.Append("< " + (int)response.StatusCode + " " + response.StatusDescription + "\n" + text + "\n");
                throw new InvalidOperationException("Graph sendMail failed: " + (int)response.StatusCode + " " + response.StatusDescription + " " + text, ex);
            }
            finally
            {
                SmtpConversation = log.ToString();
            }
        }
    }
}
