// Stand-in for the outside gateways the back end calls (not the real services): an HttpListener
// on 127.0.0.1 that plays the Microsoft sign-in token endpoint for 008_LorreNex (its send ends at
// the mail library's licence refusal, so no Graph endpoint is needed) and the SuperChoice STP
// service for 006_SbrConnectLib (SuperChoice.cs).
//   GatewayStandIn.exe <port> <clientId> <clientSecret> <outputFolder> [<scUser> <scPassword>]
// Without scUser/scPassword every SuperChoice call is refused as unauthorised.
// Each request is dispatched on method and path through the Routes table; a new endpoint is one
// more entry there and one handler method.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Newtonsoft.Json.Linq;

namespace GatewayStandIn
{
    partial class Program
    {
        static string clientId, clientSecret, outputFolder;

        delegate void Handler(HttpListenerContext context, Match path);

        static readonly List<(string Method, Regex Path, Handler Handle)> Routes = new List<(string, Regex, Handler)>
        {
            ("POST", new Regex("^/([^/]+)/oauth2/v2.0/token$"), Token),
            ("GET", new Regex("/authenticateCredential$"), ScAuthenticateCredential),
            ("POST", new Regex("/payrollReporting$"), ScPayrollReporting),
            ("POST", new Regex("/payrollReportingUpdate$"), ScPayrollReportingUpdate),
            ("GET", new Regex("/payrollReportingResult$"), ScPayrollReportingResult),
        };

        static int Main(string[] args)
        {
            if (args.Length < 4 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: GatewayStandIn.exe <port> <clientId> <clientSecret> <outputFolder> [<scUser> <scPassword>]");
                return 1;
            }
            clientId = args[1];
            clientSecret = args[2];
            outputFolder = Path.GetFullPath(args[3]);
            if (args.Length >= 6)
            {
                scUser = args[4];
                scPassword = args[5];
            }
            Directory.CreateDirectory(outputFolder);

            var listener = new HttpListener();
            // Plain HTTP on the loopback address only, where the real sign-in endpoint is served
            // over HTTPS.
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            Console.WriteLine($"GatewayStandIn listening on http://127.0.0.1:{port}/ ; messages go to {outputFolder}");
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                try
                {
                    string path = context.Request.Url.AbsolutePath;
                    var route = Routes.Select(r => (r.Method, r.Handle, Match: r.Path.Match(path)))
                        .FirstOrDefault(r => r.Method == context.Request.HttpMethod && r.Match.Success);
                    if (route.Handle == null)
                        Reply(context, 404, new JObject { ["error"] = "no endpoint " + context.Request.HttpMethod + " " + path });
                    else
                        route.Handle(context, route.Match);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("error: " + ex.Message);
                    try { Reply(context, 500, new JObject { ["error"] = ex.Message }); } catch { }
                }
            }
        }

        static string ReadBody(HttpListenerContext context)
        {
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        static void Reply(HttpListenerContext context, int status, JObject json)
        {
            byte[] body = Encoding.UTF8.GetBytes(json.ToString());
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>Sign-in: POST {tenant}/oauth2/v2.0/token, client-credentials form.</summary>
        static void Token(HttpListenerContext context, Match path)
        {
            var form = HttpUtility.ParseQueryString(ReadBody(context));
            // Only the client-credentials grant is taken, whereas the real token endpoint also
            // serves other grants such as authorization codes and refresh tokens.
            if (form["grant_type"] != "client_credentials")
            {
                Reply(context, 400, new JObject { ["error"] = "unsupported_grant_type", ["error_description"] = "grant_type must be client_credentials" });
                return;
            }
            // Any non-empty scope passes, whereas the real endpoint requires a resource's .default
            // scope for this grant and refuses other scopes.
            if (string.IsNullOrEmpty(form["scope"]))
            {
                Reply(context, 400, new JObject { ["error"] = "invalid_request", ["error_description"] = "scope is missing" });
                return;
            }
            // One id and secret pair fits every tenant named in the path, and the tenant is only
            // logged. The real endpoint checks the tenant and the app registered in it, and also
            // takes a certificate assertion in place of a secret.
            if (form["client_id"] != clientId || form["client_secret"] != clientSecret)
            {
                Console.WriteLine($"token refused for client {form["client_id"]} (tenant {path.Groups[1].Value})");
                Reply(context, 401, new JObject { ["error"] = "invalid_client", ["error_description"] = "client id or secret is wrong" });
                return;
            }
            // The token is random text built from two GUIDs, not a signed token, so no resource
            // could validate it as a real access token.
            string token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()) + Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            Console.WriteLine($"token issued to client {clientId} (tenant {path.Groups[1].Value})");
            Reply(context, 200, new JObject { ["token_type"] = "Bearer", ["expires_in"] = 3599, ["ext_expires_in"] = 3599, ["access_token"] = token });
        }
    }
}
