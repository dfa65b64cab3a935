/*
 * Builds HttpClient instances for XML requests to a fixed RequestUri and sends a single GET or
 * POST through them. Each client carries basic authentication plus client, product, software and
 * message identification headers. GetAsyncResponse and PostPayload each create their own client
 * through GetClient and dispose it afterwards, so the properties can change between calls. The
 * constructor and GetClient also set process-wide ServicePointManager options. Errors go through
 * LogError, which requires an OnLogError handler to be attached.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace SbrConnectLib
{
    public class SuperChoiceConnect
    {
        public string UserName { get; set; }
        public string Password { get; set; }
        public string RequestUri { get; set; }
        public string ClientID { get; set; }
        public string MessageID { get; set; }
        public string ProductID { get; set; }
        public string BmsVendor { get; set; }
        public string BmsName { get; set; }
        public string BmsVersion { get; set; }

        /// <summary>
        /// Event for logging error messages from connect when passing in attachment file.
        /// </summary>
        public event LogErrorHandler OnLogError;

        /// <summary>
        /// Without a handler the error is raised as an exception here, so GetAsyncResponse's
        /// inner-exception branch throws from this point before reaching its own throw.
        /// </summary>
        protected virtual void LogError(string errorMessage)
        {
            if (this.OnLogError != null)
            {
                this.OnLogError(errorMessage);
            }
            else
            {
                throw new Exception("Error Log not attached.  Error found: " + errorMessage);
            }
        }

        public SuperChoiceConnect(string userName, string password, string clientid, string messageid, string productid,
            string requestUri, string bmsVendor, string bmsName, string bmsVersion)
        {
            this.UserName = userName;
            this.Password = password;
            this.ClientID = clientid;
            this.MessageID = messageid;
            this.ProductID = productid;
            this.RequestUri = requestUri;
            this.BmsName = bmsName;
            this.BmsVendor = bmsVendor;
            this.BmsVersion = bmsVersion;

            // ServicePointManager settings apply to the whole process, not only to this instance.
            ServicePointManager.DefaultConnectionLimit = 5000;

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;
        }

        public static bool TrustAllCertificatesCallback(object sender, X509Certificate cert, X509Chain chain,
            System.Net.Security.SslPolicyErrors errors)
        {
            return errors == System.Net.Security.SslPolicyErrors.None;
        }

        public HttpClient GetClient()
        {
            ServicePointManager.DefaultConnectionLimit = 5000;
            // The handler is removed before it is added, so repeated calls keep a single copy.
            ServicePointManager.ServerCertificateValidationCallback -= TrustAllCertificatesCallback;
            ServicePointManager.ServerCertificateValidationCallback += TrustAllCertificatesCallback;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 | SecurityProtocolType.Tls13;

            HttpClient client = new HttpClient();
            client.DefaultRequestHeaders.Accept.Clear();
            // Requests that run longer than 500 seconds are cancelled.
            client.Timeout = TimeSpan.FromSeconds(500);

            // The header value is the Base64 form of the ASCII text "user:password". For UserName
            // "a" and Password "b", the text "a:b" encodes to "YTpi".
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic",
                Convert.ToBase64String(Encoding.ASCII.GetBytes(string.Format("{0}:{1}", this.UserName, this.Password))));
            client.DefaultRequestHeaders.Add("X-Client-ID", this.ClientID);
            client.DefaultRequestHeaders.Add("X-Product-ID", this.ProductID);

            // The BMS headers are omitted when null or empty.
            if (!String.IsNullOrEmpty(this.BmsName))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Name", this.BmsName);
            }

            if (!String.IsNullOrEmpty(this.BmsVendor))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Vendor", this.BmsVendor);
            }

            if (!String.IsNullOrEmpty(this.BmsVersion))
            {
                client.DefaultRequestHeaders.Add("X-Bms-Version", this.BmsVersion);
            }

            // Only null is checked here, so an empty MessageID still sends an empty X-Message-ID
            // header.
            if (this.MessageID != null)
            {
                client.DefaultRequestHeaders.Add("X-Message-ID", this.MessageID);
            }

            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/xml"));
            return client;
        }

        
        public HttpResponseMessage GetAsyncResponse()
        {
            var client = GetClient();
            try
            {
                var response = client.GetAsync(this.RequestUri);
                return response.Result;
            }
            catch (Exception ex)
            {
                if (ex.InnerException != null)
                {
                    // Takes the message from two levels down when present, otherwise from one
                    // level. For an AggregateException wrapping an HttpRequestException that wraps
                    // a WebException, the WebException's message is logged and rethrown.
                    var errorMessage = ex.InnerException.InnerException != null ? ex.InnerException.InnerException.Message : ex.InnerException.Message;
                    LogError(errorMessage);
                    throw new Exception(errorMessage, ex);
                }
                else
                {
                    LogError(ex.Message);
                    // A failure with no inner exception is logged and null is returned, so callers
                    // must check for null before passing the result to HandleResponse.
                    return null;
                }
            }
            finally
            {
                client.Dispose();
                client = null;
            }
        }

        public HttpStatusCode HandleResponse(HttpResponseMessage response)
        {
            // Non-success statuses are logged, but the code is still returned; nothing throws
            // unless no log handler is attached.
            if (!response.IsSuccessStatusCode)
            {
                LogError("Error: " + response.StatusCode);
            }

            return response.StatusCode;
        }

        public HttpResponseMessage PostPayload(string pl)
        {
            var client = GetClient();
            try
            {
                var content = new StringContent(pl, Encoding.UTF8, "application/xml");
                // Unlike GetAsyncResponse, failures here propagate without being logged.
                return client.PostAsync(this.RequestUri, content).Result;
            }
            finally
            {
                client.Dispose();
                client = null;
            }
        }
    }
}
