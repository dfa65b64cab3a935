/*
 * Sends one email through the Microsoft Graph sendMail endpoint with the EASendMail library, after
 * getting an app-only OAuth access token by the client credentials grant. Callers set the public
 * properties and then call SendEmail. SendEmail logs the inputs, validates them, gets the token
 * through MsGraphOAuthAuthentication and PostString, fills the shared SmtpMail object and sends
 * it. Failures return false with ErrorMessage set, and each step appends to LogData, which callers
 * read afterwards for verbose output. The SmtpMail field lives as long as the instance, so
 * addresses added by one SendEmail call stay on it for any later call on the same object.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

using EASendMail;

namespace OAuthEmailService
{
	public class OAuthSendEmail
	{
		/// <summary>
		/// Passed to the SmtpMail constructor below as the library's licence code.
		/// </summary>
		public const string EaSmtpMailLicenceKey = "YOUR-EASENDMAIL-LICENCE-KEY";		// EASendMail 6.5

		// Members
		public string TenantId { get; set; }
		public string ClientId { get; set; }
		public string ClientSecret { get; set; }
		public string SenderEmail { get; set; }
		public string ReplyToEmail { get; set; }
		public List<string> RecipientList { get; set; }
		public List<string> CcList { get; set; }
		public List<string> BccList { get; set; }
		public string Subject { get; set; }
		public string Body { get; set; }
		public List<string> Attachments { get; set; }     // Local file paths for each attachment
		public string ErrorMessage { get; set; } = string.Empty;
		/// <summary>
		/// Only AddLog changes this text, and it only appends, with each entry ending in CRLF.
		/// </summary>
		public string LogData { get; private set; } = string.Empty;
		private SmtpMail oMail = new SmtpMail(EaSmtpMailLicenceKey);

		// Logging functions
		private void AddLog(string message)
		{
			LogData += message + "\r\n";
		}
		/// <summary>
		/// Runs before validation, so even a rejected send shows what was supplied. The secret is
		/// written as a fixed placeholder, never its value.
		/// </summary>
		private void LogInitialData()
		{
			// Log the initial parameter data for possible future debugging
			AddLog("Tenant ID: " + TenantId);
			AddLog("Client ID: " + ClientId);
			AddLog("Client Secret: " + "<Hidden>");
			AddLog("Sender: " + SenderEmail);
			if (RecipientList != null && RecipientList.Any())
			{
				foreach (string recipient in RecipientList)
				{
					AddLog("Recipient: " + recipient);
				}
			}
			else
			{
				AddLog("Recipient: (none)");
			}

			if (CcList != null && CcList.Any())
			{
				foreach (string cc in CcList)
				{
					AddLog("CC: " + cc);
				}
			}
			else
			{
				AddLog("Cc: (none)");
			}
			if (BccList != null && BccList.Any())
			{
				foreach (string bcc in BccList)
				{
					AddLog("BCC: " + bcc);
				}
			}
			else
			{
				AddLog("Bcc: (none)");
			}
			if (Attachments != null && Attachments.Any())
			{
				foreach (string attachment in Attachments)
				{
					// Entries that are blank after trimming are skipped here, the same as in
					// ValidProperties.
					if (attachment.Trim().Length > 0)
					{
						AddLog("Attachment (" + (File.Exists(attachment) ? "exists" : "doesn't exist") + "): " + attachment);
					}
				}
			}
			else
			{
				AddLog("Attachment: (none)");
			}
			AddLog("Body: " + Body);
		}

		/// <summary>
		/// Gathers every problem instead of stopping at the first, so one message names them all,
		/// e.g. "The following properties must be set: ClientId, RecipientList". Cc, Bcc, Subject
		/// and Body are not checked.
		/// </summary>
		private bool ValidProperties()
		{
			List<string> missingProperties = new List<string>();
			if (string.IsNullOrEmpty(TenantId))
				missingProperties.Add("TenantId");
			if (string.IsNullOrEmpty(ClientId))
				missingProperties.Add("ClientId");
			if (string.IsNullOrEmpty(ClientSecret))
				missingProperties.Add("ClientSecret");
			if (string.IsNullOrEmpty(SenderEmail))
				missingProperties.Add("SenderEmail");
			if (string.IsNullOrEmpty(ReplyToEmail))
				missingProperties.Add("ReplyToEmail");
			if (RecipientList is null || !RecipientList.Any())
				missingProperties.Add("RecipientList");
			if (Attachments != null && Attachments.Any())
			{
				foreach (string attachment in Attachments)
				{
					if (attachment.Trim().Length > 0 && !File.Exists(attachment))
						missingProperties.Add("Attachment '" + attachment + "' doesn't exist");
				}
			}

			if (missingProperties.Any())
			{
				ErrorMessage = "The following properties must be set: " + string.Join(", ", missingProperties);
				AddLog(ErrorMessage);
				return false;
			}

			ErrorMessage = string.Empty;
			return true;
		}

		/// <summary>
		/// Posts a form-encoded body and returns the response text. On an HTTP error status it
		/// records the status and the server's reply in ErrorMessage, then returns the sentinel
		/// "False", which the caller compares against. Only WebException is caught; any other
		/// exception, including one from GetRequestStream, goes up to SendEmail's catch.
		/// </summary>
		private string PostString(string uri, string requestData)
		{
			HttpWebRequest httpWReq = WebRequest.Create(uri) as HttpWebRequest;
			httpWReq.Method = "POST";
			httpWReq.ContentType = "application/x-www-form-urlencoded";
			using (Stream stream = httpWReq.GetRequestStream())
			{
				byte[] requestDataBytes = Encoding.UTF8.GetBytes(requestData);
				stream.Write(requestDataBytes, 0, requestDataBytes.Length);
				stream.Close();
			}

			try
			{
				using (StreamReader sr = new StreamReader((httpWReq.GetResponse() as HttpWebResponse).GetResponseStream()))
				{
					string result = sr.ReadToEnd();
					AddLog("Succesfully got an access token");
					return result;
				}
			}
			catch (WebException ex)
			{
				if (ex.Status == WebExceptionStatus.ProtocolError)
				{
					HttpWebResponse response = ex.Response as HttpWebResponse;
					if (response != null)
					{
						AddLog("HTTP: " + response.StatusCode);

						using (StreamReader sr = new StreamReader(response.GetResponseStream()))
						{
							string responseText = sr.ReadToEnd();
							ErrorMessage = "An exception occurred while sending the email - Server Response: " + responseText;
							AddLog(ErrorMessage);
						}
					}
				}
			}
			return "False";
		}

		// NOTE: Uses Microsoft Graph to send the email.  See: https://docs.microsoft.com/en-us/graph/tutorials/cpp#part-3-modify-the-app-to-allow-oauth-sign-in
		private SmtpServer MsGraphOAuthAuthentication(MailAddress userAccount)
		{
			// Values are escaped so that a secret containing '&' or '=' cannot split the form
			// fields.
			string requestData = "client_id=" + Uri.EscapeDataString(ClientId) + "&client_secret=" + Uri.EscapeDataString(ClientSecret) + "&scope=https://graph.microsoft.com/.default&grant_type=client_credentials";
			string authorityUri = (ConfigurationManager.AppSettings["SignInAuthority"] ?? "https://login.microsoftonline.com/") + TenantId + "/oauth2/v2.0/token";
			string accessTokenRequest = PostString(authorityUri, requestData);
			if (accessTokenRequest == "False")
			{
				ErrorMessage = "Unable to send email: failed to get access token.";
				AddLog(ErrorMessage);
				return null;
			}

			// The parsed AccessToken becomes the password for XOAUTH2 below.
			OAuthResponseParser oresp = new OAuthResponseParser();
			oresp.Load(accessTokenRequest);
			// The endpoint is per mailbox, so the sender's address picks whose mailbox sends.
			SmtpServer oServer = new SmtpServer("https://graph.microsoft.com/v1.0/users/" + userAccount.Address + "/sendMail");
			oServer.Protocol = ServerProtocol.ExchangeGraphApi;
			oServer.AuthType = SmtpAuthType.XOAUTH2;
			oServer.ConnectType = SmtpConnectType.ConnectSTARTTLS;
			// Use the email address you want to send from here:
			oServer.User = userAccount.Address;
			oServer.Password = oresp.AccessToken;
			return oServer;
		}

		public bool SendEmail()
		{
			try
			{
				LogInitialData();

				if (!ValidProperties())
				{
					return false;
				}

				// From must be set before authentication, because its address builds the Graph
				// URL.
				oMail.From = new MailAddress(SenderEmail);

				SmtpServer oServer = MsGraphOAuthAuthentication(oMail.From);
				if (oServer is null)
				{
					return false;
				}

				oMail.ReplyTo = new MailAddress(ReplyToEmail);

				// ValidProperties guarantees at least one recipient; unlike Cc and Bcc, blank
				// entries are not filtered out here.
				foreach (string recp in RecipientList)
				{
					oMail.To.Add(recp);
				}

				if (CcList != null && CcList.Any())
				{
					foreach (string cc in CcList)
					{
						if (cc.Trim().Length > 0)
						{
							oMail.Cc.Add(cc);
						}
					}
				}
				if (BccList != null && BccList.Any())
				{
					foreach (string bcc in BccList)
					{
						if (bcc.Trim().Length > 0)
						{
							oMail.Bcc.Add(bcc);
						}
					}
				}

				oMail.Subject = Subject;
				oMail.TextBody = Body;

				if (Attachments != null && Attachments.Any())
				{
					foreach (string attachment in Attachments)
					{
						// Whitespace-only entries pass IsNullOrEmpty but fail File.Exists, so they
						// are skipped.
						if (!String.IsNullOrEmpty(attachment) && File.Exists(attachment))
						{
							oMail.AddAttachment(attachment);
						}
					}
				}

				// Send email
				SmtpClient oSmtp = new SmtpClient();

				int begin = 0;
				int end = 0;
				oSmtp.SendMail(oServer, oMail);
				// This will hide the password in the verbose logging
				begin = oSmtp.SmtpConversation.IndexOf("Password: ");
				if (begin >= 0)
				{
					end = oSmtp.SmtpConversation.IndexOf('\n', begin);
					AddLog(oSmtp.SmtpConversation.Remove(begin, (end >= 0 ? end : oSmtp.SmtpConversation.Length) - begin));
				}
				else
				{
					AddLog(oSmtp.SmtpConversation);
				}

				return true;
			}
			catch (Exception ex)
			{
				// Any failure, whether building addresses, sending or reading the conversation,
				// ends here with the exception text kept in ErrorMessage.
				ErrorMessage = "Unable to send email: an exception occurred - " + ex.Message;
				AddLog(ErrorMessage);

				return false;
			}
		}

	}
}
