// Stand-in for the EASendMail mail library (not the real library): only the members that
// 008_LorreNex (OAuthEmailService.OAuthSendEmail) names, written from that caller. The library
// checks the licence code given to SmtpMail before it sends; no valid licence code exists here
// and none may be made, so SendMail always refuses the code and opens no connection.
using System;
using System.Collections.Generic;
using System.IO;

namespace EASendMail
{
    public enum ServerProtocol { SMTP, ExchangeGraphApi }

    public enum SmtpAuthType { XOAUTH2 }

    public enum SmtpConnectType { ConnectSTARTTLS }

    public class MailAddress
    {
        public MailAddress(string address)
        {
            Address = address;
        }

        public string Address { get; }
    }

    public class SmtpMail
    {
        public SmtpMail(string licenceCode)
        {
            LicenceCode = licenceCode;
        }

        internal string LicenceCode { get; }
        public MailAddress From { get; set; }
        public MailAddress ReplyTo { get; set; }
        public List<string> To { get; } = new List<string>();
        public List<string> Cc { get; } = new List<string>();
        public List<string> Bcc { get; } = new List<string>();
        public string Subject { get; set; }
        public string TextBody { get; set; }

        /// <summary>The file would be read when the mail is sent, which the licence refusal prevents.</summary>
        public void AddAttachment(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException("Attachment not found.", path);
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
        /// <summary>The exchange of the last SendMail; empty, as the licence refusal comes first.</summary>
        public string SmtpConversation { get; } = "";

        /// <summary>Checks the licence code first; no code is valid here, so it always refuses.</summary>
        public void SendMail(SmtpServer server, SmtpMail mail)
        {
            throw new InvalidOperationException("The licence code \"" + mail.LicenceCode + "\" is not valid: no mail was sent.");
        }
    }
}
