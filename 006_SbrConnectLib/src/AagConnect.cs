/*
 * Wraps the HTTP calls to the Access ATO Gateway: client registration, OAuth token, subscription
 * id, lodgement submission and lodgement status query. Registration and token calls go to the auth
 * URL. Subscription id and lodgement calls go to the root URL, with the access token in the
 * authorization header. AagAuthentication drives the first three in that order, and AagWorkflow
 * calls DoLodge and DoQueryResult with the resulting token. Every instance shares one static
 * HttpClient and handler, so connection pooling and TLS settings are common to the whole class.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using SbrConnectUtilsLib;

namespace SbrConnectLib
{
    public class AagConnect
    {
        // tls 1.2 reqd. though providing other as well.
        private static readonly HttpClientHandler clientHandler = new HttpClientHandler()
        {
            SslProtocols = SslProtocols.Tls13
                           | SslProtocols.Tls12
            ,
            ServerCertificateCustomValidationCallback = TrustAllCertificatesCallback
        };
        
        private static readonly HttpClient client = new HttpClient(clientHandler);

        private readonly string AagAuthUrl;
        private readonly string AagRootUrl;

        public AagConnect(string authUrl, string rootUrl)
        {
            AagAuthUrl = authUrl;
            AagRootUrl = rootUrl;
        }

        private const string UriSuffixRegistration = "registration";
        private const string UriSuffixToken = "token";
        private const string UriSuffixSsid = "ssid";
        private const string UriSuffixLodgement = "lodgements";

        /// <summary>
        /// Accepts a server certificate only when the platform reported no SSL policy errors, so
        /// any chain, name or missing-certificate error rejects the connection.
        /// </summary>
        private static bool TrustAllCertificatesCallback(object sender, X509Certificate cert, X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            return errors == System.Net.Security.SslPolicyErrors.None;
        }

        public async Task<BatchLodgeResult> DoLodge(string jsonPayloadString, string aagToken)
        {
            // No separator is inserted between the root URL and the suffix; the root URL is used
            // exactly as given.
            var request = new HttpRequestMessage(HttpMethod.Post, AagRootUrl + UriSuffixLodgement);
            
            // The token value is sent as-is; no scheme prefix is added here.
            request.Headers.Add("authorization", aagToken);
            request.Headers.Add("x-log-level", "Verbose");
            request.Content = new StringContent(jsonPayloadString, Encoding.UTF8, "application/json");
            var response = await client.SendAsync(request);

            // We expect status codes of OK(200), BAD_REQUEST(400) or INTERNAL_SERVER_ERROR(500), and are able to process the response in any of these cases.
            if (response.StatusCode == HttpStatusCode.OK || response.StatusCode == HttpStatusCode.BadRequest || response.StatusCode == HttpStatusCode.InternalServerError)
            {
                var responseContentString = await response.Content.ReadAsStringAsync();
                // An empty body on one of these statuses throws the "returned to information
                // payload" error instead of returning a result.
                if (!string.IsNullOrEmpty(responseContentString))
                {
                    var responsePayload = JsonConvert.DeserializeObject<LodgementRequestResponse>(responseContentString);
                    // Success means the parsed payload reports IsSuccess. In that case Status is
                    // LodgementSubmitted and the message is "Submission Initiated"; otherwise
                    // Status is WorkflowException and the message is the server's error text.
                    return new BatchLodgeResult
                    {
                        BatchLodgeResponse = responsePayload,
                        ResponsePayload = responseContentString,
                        SuccessfulInteraction = responsePayload != null && responsePayload.IsSuccess,
                        Status = responsePayload != null && responsePayload.IsSuccess?AagEnums.AagPayloadStatus.LodgementSubmitted:AagEnums.AagPayloadStatus.WorkflowException,
                        ErrorMessage = responsePayload != null && responsePayload.IsSuccess? "Submission Initiated": responsePayload.ErrorMessage
                    };
                }
                throw new Exception($"Error {(int)response.StatusCode} - {response.StatusCode} when lodging PAYEVNT - lodgement returned to information payload.");
            }

            // Any other status, such as 401 or 404, ends here without reading the body.
            throw new Exception($"Error {(int)response.StatusCode} - {response.StatusCode} when lodging PAYEVNT - lodgement failed.");
        }

        public async Task<BatchLodgeQueryResult> DoQueryResult(string requestID, string aagToken)
        {
            // For request id "42" the path ends in "lodgements/42". The path segment is written
            // out here and does not use UriSuffixLodgement.
            var eqUrl = AagRootUrl + "lodgements/" + requestID;
            
            var request = new HttpRequestMessage(HttpMethod.Get, eqUrl);
            
            request.Headers.Add("authorization", aagToken);
            var response = await client.SendAsync(request);
            // A non-success status throws HttpRequestException before the body is read, so failed
            // queries reach the caller's general exception handler.
            response.EnsureSuccessStatusCode();
            var responseContentString = await response.Content.ReadAsStringAsync();
            var queryResponse = new BatchLodgeQueryResult(JsonConvert.DeserializeObject<BatchLodgeQueryResponse>(responseContentString))
            {
                ResponsePayload = responseContentString
            };
            // Only records that the body deserialized to an object; the lodgement outcome itself
            // is not inspected.
            queryResponse.SuccessfulInteraction = queryResponse.BatchLodgeQueryResponsePayload != null;
            
            return queryResponse;

        }


        /// <summary>
        /// Registers the client with the ATO. The registration endpoint will return a new identifier and secret which we can use to request OAuth tokens
        /// </summary>
        /// <param name="productType">Product identifier expected by the registration endpoint.</param>
        /// <param name="clientNumber">The customerId of the party on whose behalf requests are made.</param>
        /// <param name="id1">First registration tag.</param>
        /// <param name="id2">Second registration tag.</param>
        /// <returns>New client identifier and secret for requesting OAuth token and SSID ato</returns>
        public async Task<AagRegisterResponse> RegisterClient(string productType, string clientNumber, string id1, string id2)
        {
            var requestBody = new AagRegisterRequest
            {
                CustomerId = clientNumber,
                ProductType = productType,
                Tags = new Dictionary<string, string> {
                    { "id1", id1 },
                    { "id2", id2 },
                }
            };
            // Removes CRLF pairs so the body goes out as a single line.
            var bodyJson = JsonConvert.SerializeObject(requestBody).Replace("\r\n", "");

            var request = new HttpRequestMessage(HttpMethod.Post, AagAuthUrl + UriSuffixRegistration)
            {
                Content = new StringContent(bodyJson, Encoding.UTF8, "application/json")
            };
            var response = await client.SendAsync(request);
            response.EnsureSuccessStatusCode();
            var contentString = await response.Content.ReadAsStringAsync();
            return JsonConvert.DeserializeObject<AagRegisterResponse>(contentString);

        }

        /// <summary>
        /// Token must be requested for any lodgement payloads, on behalf of a single ABN
        /// </summary>
        /// <param name="clientId">The client identifier returned on AAG client registration</param>
        /// <param name="secret">ATO generated secret</param>
        /// <returns></returns>
        public async Task<AagTokenResponse> GetToken(string clientId, string secret)
        {
            var tokenRequest = new HttpRequestMessage(HttpMethod.Post, AagAuthUrl + UriSuffixToken);

            // Client credentials grant with the "lodge" scope, sent form-encoded rather than as
            // JSON.
            var tokenContent = new FormUrlEncodedContent(new List<KeyValuePair<string, string>>()
            {
                new KeyValuePair<string, string>("client_id", clientId),
                new KeyValuePair<string, string>("client_secret", secret),
                new KeyValuePair<string, string>("grant_type", "client_credentials"),
                new KeyValuePair<string, string>("scope", "lodge")
            });

            tokenRequest.Content = tokenContent;
            var tokenResponse = await client.SendAsync(tokenRequest);
            // A rejected client id or secret surfaces here as HttpRequestException, which
            // AagAuthentication rewraps as UnauthorizedAccessException.
            tokenResponse.EnsureSuccessStatusCode();

            var tokenResponseJson = await tokenResponse.Content.ReadAsStringAsync();
            return JsonConvert.DeserializeObject<AagTokenResponse>(tokenResponseJson);
        }

        /// <summary>
        /// Requests a software subscription identifier for the given ABN
        /// </summary>
        /// <param name="abn">abn to request</param>
        /// <param name="productId">product identifier of the payroll software</param>
        /// <returns></returns>
        public async Task<AagSsidResponse> GetSsid(string abn, string productId, string aagToken)
        {
            var ssidRequestBody = new AagSsidRequest
            {
                Abn = abn,
                ProductId = productId
            };

            var bodyJson = JsonConvert.SerializeObject(ssidRequestBody).Replace("\r\n", "");

            var request = new HttpRequestMessage(HttpMethod.Post, AagRootUrl + UriSuffixSsid);
            // Carries the same raw token header as the lodgement calls.
            request.Headers.Add("Authorization", aagToken);
            request.Content = new StringContent(bodyJson, Encoding.UTF8, "application/json");

            var response = await client.SendAsync(request);
            response.EnsureSuccessStatusCode();

            // The caller reads the subscription id from Data.Ssid on the result.
            return JsonConvert.DeserializeObject<AagSsidResponse>(await response.Content.ReadAsStringAsync());
        }
    }
}
