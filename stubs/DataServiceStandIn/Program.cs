// Stand-in for the data web service and its SignalR 2 hub "dataloaderhub" (not the real service).
// It lets the data loader (001) run here: it answers the REST calls the loader makes, serves the
// SignalR 2 server side (negotiate, connect, start, longPolling/serverSentEvents, send, abort,
// reconnect, ping), decodes and stores the uploaded rows, records every answer the loader posts,
// and lets an operator push hub messages through local /admin endpoints.
// Usage: DataServiceStandIn.exe <port> <dataFolder> <token> [<token> ...] [--latest-version=x.y.z.w]
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DataServiceStandIn
{
    class HubConnection
    {
        public string Id;
        public readonly List<KeyValuePair<long, string>> Messages = new List<KeyValuePair<long, string>>();
        public long LastId;
        public DateTime LastSeen = DateTime.UtcNow;
        public int OpenStreams;
        public bool Aborted;
        public bool Active => !Aborted && (OpenStreams > 0 || DateTime.UtcNow - LastSeen < TimeSpan.FromSeconds(90));
    }

    class Registration
    {
        public string Token, MachineId, ConnectionId;
        public JToken Info;
    }

    static class Program
    {
        static readonly object Sync = new object();
        static int Port;
        static string DataDir;
        static string LatestVersion = "0.0.0.0";
        static readonly HashSet<string> Tokens = new HashSet<string>();
        static readonly Dictionary<string, HubConnection> Connections = new Dictionary<string, HubConnection>();
        static readonly Dictionary<string, Registration> Registrations = new Dictionary<string, Registration>();
        static readonly Dictionary<Guid, JObject> Requests = new Dictionary<Guid, JObject>();
        static readonly Dictionary<string, long> TableRows = new Dictionary<string, long>(StringComparer.OrdinalIgnoreCase);
        static readonly List<JObject> Answers = new List<JObject>();
        static long NextJobId = 1000;

        static int Main(string[] args)
        {
            var positional = args.Where(a => !a.StartsWith("--")).ToList();
            if (positional.Count < 3 || !int.TryParse(positional[0], out Port))
            {
                Console.Error.WriteLine("usage: DataServiceStandIn.exe <port> <dataFolder> <token> [<token> ...] [--latest-version=x.y.z.w]");
                return 1;
            }
            DataDir = Path.GetFullPath(positional[1]);
            Directory.CreateDirectory(DataDir);
            foreach (var t in positional.Skip(2)) Tokens.Add(t);
            foreach (var a in args.Where(a => a.StartsWith("--latest-version="))) LatestVersion = a.Substring(17);

            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{Port}/");
            listener.Start();
            Console.WriteLine($"Data service stand-in listening on http://127.0.0.1:{Port}/ (data folder {DataDir}, {Tokens.Count} valid token(s))");

            // The service checks each registered loader now and then; the loader drops a connection
            // that has had no ConnectionCheck for 10 minutes.
            new Timer(_ => SendConnectionChecks(), null, TimeSpan.FromMinutes(2), TimeSpan.FromMinutes(2));

            while (true)
            {
                var ctx = listener.GetContext();
                new Thread(() => Handle(ctx)) { IsBackground = true }.Start();
            }
        }

        // ---------------------------------------------------------------- HTTP plumbing

        static void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            var segs = req.Url.AbsolutePath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(Uri.UnescapeDataString).ToArray();
            var low = segs.Select(s => s.ToLowerInvariant()).ToArray();
            try
            {
                if (low.Length > 0 && low[0] == "signalr") SignalR(ctx, low.Length > 1 ? low[1] : "");
                else if (low.Length > 0 && low[0] == "admin") Admin(ctx, low.Length > 1 ? low[1] : "");
                else Rest(ctx, segs, low);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"[error] {req.HttpMethod} {req.Url.PathAndQuery}: {ex.Message}");
                try { Reply(ctx, 500, JsonConvert.SerializeObject(ex.Message)); } catch { }
            }
        }

        static string ReadBody(HttpListenerRequest req)
        {
            Stream s = req.InputStream;
            if (string.Equals(req.Headers["Content-Encoding"], "gzip", StringComparison.OrdinalIgnoreCase))
                s = new GZipStream(s, CompressionMode.Decompress);
            using (var r = new StreamReader(s, Encoding.UTF8)) return r.ReadToEnd();
        }

        static void Reply(HttpListenerContext ctx, int status, string body, string contentType = "application/json; charset=utf-8")
        {
            var bytes = Encoding.UTF8.GetBytes(body ?? "");
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.OutputStream.Close();
        }

        static void Json(HttpListenerContext ctx, object value) => Reply(ctx, 200, JsonConvert.SerializeObject(value));

        // ---------------------------------------------------------------- REST endpoints of the service

        static void Rest(HttpListenerContext ctx, string[] segs, string[] low)
        {
            var req = ctx.Request;
            string path = string.Join("/", low);
            Console.WriteLine($"[http] {req.HttpMethod} /{string.Join("/", segs)}");

            if (path == "dataloader/version") { Json(ctx, LatestVersion); return; }
            if (path == "common/utc")
            {
                // The loader reads this with JavaScriptSerializer, whose DateTime form is \/Date(ms)\/.
                long ms = (long)(DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds;
                Reply(ctx, 200, "\"\\/Date(" + ms + ")\\/\"");
                return;
            }
            if (low.Length == 4 && low[0] == "dataloader" && low[1] == "token" && low[3] == "isvalid")
            {
                lock (Sync) Json(ctx, Tokens.Contains(segs[2]));
                return;
            }
            if (low.Length == 4 && low[0] == "dataloader" && low[1] == "token" && low[3] == "regionwsurl")
            {
                bool valid; lock (Sync) valid = Tokens.Contains(segs[2]);
                if (valid) Json(ctx, $"http://127.0.0.1:{Port}/"); else Reply(ctx, 436, JsonConvert.SerializeObject("Security token is not valid."));
                return;
            }
            if (path == "dataloader/updatestartupinformation") { Register(ctx, JObject.Parse(ReadBody(req))["content"]); return; }
            if (path == "dataloader/unregister")
            {
                var token = (string)JObject.Parse(ReadBody(req))["content"];
                bool removed; lock (Sync) removed = token != null && Registrations.Remove(token);
                Console.WriteLine($"[register] unregister {token}: {(removed ? "removed" : "was not registered")}");
                Json(ctx, removed ? 0 : 1);
                return;
            }
            if (low.Length == 3 && low[0] == "dataloader" && low[1] == "temporaryrequest")
            {
                JObject info = null;
                if (Guid.TryParse(segs[2], out var g)) lock (Sync) Requests.TryGetValue(g, out info);
                if (info == null) Reply(ctx, 404, JsonConvert.SerializeObject("Unknown request " + segs[2]));
                else Reply(ctx, 200, info.ToString(Formatting.None));
                return;
            }
            if (low.Length == 5 && low[0] == "dataloader" && low[2] == "connection" && low[4] == "check")
            {
                Registration r; HubConnection c = null;
                lock (Sync)
                {
                    Registrations.TryGetValue(segs[1], out r);
                    if (r != null) Connections.TryGetValue(r.ConnectionId, out c);
                }
                Json(ctx, r == null ? "NotRegistered" : r.ConnectionId != segs[3] ? "OtherConnection" : c == null || !c.Active ? "NotConnected" : "OK");
                return;
            }
            if (path == "dataloader/initialize") { Initialize(ctx, JObject.Parse(ReadBody(req))); return; }
            if (low.Length == 3 && low[0] == "dataloader" && low[2] == "senddata") { SendData(ctx, segs[1]); return; }

            // Everything else the loader posts is an answer: callbacks, acknowledgements, reports, logs.
            string body = ReadBody(req);
            JToken content = null;
            try { content = string.IsNullOrWhiteSpace(body) ? null : JToken.Parse(body); } catch { content = body; }
            string endpoint = segs.Length > 1 ? segs[segs.Length - 1] : path;
            var extra = new JObject();
            if (low.Length == 3 && low[0] == "dataloader" && (low[2] == "reportsuccess" || low[2] == "kill"))
            {
                extra["Table"] = segs[1];
                lock (Sync) extra["RowsReceived"] = TableRows.TryGetValue(segs[1], out var n) ? n : 0;
            }
            if (low.Length == 2 && low[0] == "dataloader" && low[1] == "reportfailure" && content?["DataLoadTable"] is JValue t && t.Type == JTokenType.String)
                lock (Sync) extra["RowsReceived"] = TableRows.TryGetValue((string)t, out var n) ? n : 0;
            Record(endpoint, content, extra, req.Headers["Authorization"]);
            Reply(ctx, 200, "");
        }

        static void Register(HttpListenerContext ctx, JToken info)
        {
            string token = (string)info?["SecurityToken"], machine = (string)info?["MachineId"], conn = (string)info?["ConnectionId"];
            int code;
            lock (Sync)
            {
                if (token == null || !Tokens.Contains(token)) code = -1;
                else if (Registrations.TryGetValue(token, out var old) && old.MachineId != machine
                         && Connections.TryGetValue(old.ConnectionId ?? "", out var oc) && oc.Active) code = 150;
                else
                {
                    code = 0;
                    Registrations[token] = new Registration { Token = token, MachineId = machine, ConnectionId = conn, Info = info };
                    foreach (var s in info["SecondarySecurityTokens"]?.Values<string>() ?? Enumerable.Empty<string>())
                        if (Tokens.Contains(s)) Registrations[s] = new Registration { Token = s, MachineId = machine, ConnectionId = conn, Info = info };
                }
            }
            Console.WriteLine($"[register] token {token} machine {machine} ({(string)info?["MachineName"]}, version {(string)info?["Version"]}) connection {conn}: {(code < 0 ? "refused, token not valid" : code.ToString())}");
            if (code < 0) Reply(ctx, 436, JsonConvert.SerializeObject("Security token is not valid."));
            else Json(ctx, code);
        }

        static void Initialize(HttpListenerContext ctx, JObject p)
        {
            long job = (long?)p["JobRecId"] ?? 0;
            JObject info;
            lock (Sync) info = Requests.Values.FirstOrDefault(r => (long?)r["JobWorkerTaskRecId"] == job);
            if (info == null) { Reply(ctx, 404, JsonConvert.SerializeObject("No data load for job " + job)); return; }
            string table = (string)info["DataLoadTable"];
            File.WriteAllText(TablePath(table, ".columns.json"), (p["TableMetaData"] ?? new JObject()).ToString());
            File.WriteAllText(TablePath(table, ".rows.jsonl"), "");
            lock (Sync) TableRows[table] = 0;
            var cols = (p["TableMetaData"] as JObject)?["Columns"]?.Select(c => (string)c["ColumnName"] + " " + (string)c["DataTypeName"]);
            Console.WriteLine($"[load] initialize job {job} -> table {table} ({(cols == null ? "no columns" : string.Join(", ", cols))}); database {(string)p["DatabaseVersion"]}");
            Json(ctx, table);
        }

        static void SendData(HttpListenerContext ctx, string table)
        {
            lock (Sync)
                if (!TableRows.ContainsKey(table)) { Reply(ctx, 404, JsonConvert.SerializeObject("Data load " + table + " was not initialized.")); return; }
            Stream s = ctx.Request.InputStream;
            if (string.Equals(ctx.Request.Headers["DataCompressed"], "True", StringComparison.OrdinalIgnoreCase))
                s = new GZipStream(s, CompressionMode.Decompress);
            var ms = new MemoryStream();
            s.CopyTo(ms);
            ms.Position = 0;
            // The batch is a BinaryFormatter-serialised List(Of Object) of Object() rows, slot 0 = row number.
            var rows = (System.Collections.IList)new BinaryFormatter().Deserialize(ms);
            var sb = new StringBuilder();
            foreach (var row in rows) sb.Append(JsonConvert.SerializeObject(row)).Append('\n');
            long total;
            lock (Sync)
            {
                File.AppendAllText(TablePath(table, ".rows.jsonl"), sb.ToString());
                total = TableRows[table] += rows.Count;
            }
            Console.WriteLine($"[load] {table}: received {rows.Count} rows ({total} in all)");
            Reply(ctx, 200, "");
        }

        static string TablePath(string table, string ext)
        {
            var safe = new string(table.Select(ch => char.IsLetterOrDigit(ch) || ch == '_' || ch == '-' || ch == '.' ? ch : '_').ToArray());
            return Path.Combine(DataDir, safe + ext);
        }

        // Keeps what the loader answered. The loader sends the same answer under different keys
        // depending on the path (ErrorMessage/Servers vs lMessage/lServers, ErrorMessage vs Message):
        // "Answer" holds it under one spelling (Message, Servers, Tables, ...), "Body" as sent.
        static void Record(string endpoint, JToken body, JObject extra, string authorization)
        {
            var answer = new JObject();
            if (body is JObject o)
                foreach (var p in o.Properties())
                {
                    string k = p.Name;
                    if (k == "ErrorMessage") k = "Message";
                    else if (k.Length > 1 && k[0] == 'l' && char.IsUpper(k[1])) k = k.Substring(1);
                    answer[k] = p.Value;
                }
            foreach (var p in extra.Properties()) answer[p.Name] = p.Value;
            JObject rec;
            lock (Sync)
            {
                rec = new JObject
                {
                    ["Seq"] = Answers.Count + 1,
                    ["Time"] = DateTime.UtcNow.ToString("o"),
                    ["Endpoint"] = endpoint,
                    ["HubRequestId"] = (string)answer["TalvoLioHubRequestId"],
                    ["JobWorkerTaskRecId"] = answer["JobWorkerTaskRecId"],
                    ["Authorization"] = authorization,
                    ["Answer"] = answer,
                    ["Body"] = body
                };
                Answers.Add(rec);
                File.AppendAllText(Path.Combine(DataDir, "answers.jsonl"), rec.ToString(Formatting.None) + "\n");
            }
            var text = answer.ToString(Formatting.None);
            Console.WriteLine($"[answer #{rec["Seq"]}] {endpoint}: {(text.Length > 3000 ? text.Substring(0, 3000) + "..." : text)}");
        }

        // ---------------------------------------------------------------- operator endpoints

        static void Admin(HttpListenerContext ctx, string what)
        {
            var q = ctx.Request.QueryString;
            switch (what)
            {
                case "request":
                    { var g = AddRequest(ReadBody(ctx.Request), q["guid"]); Json(ctx, new { guid = g, request = Requests[g] }); return; }
                case "run":
                    {
                        var g = AddRequest(ReadBody(ctx.Request), q["guid"]);
                        var sent = Push(q["method"], new JArray(g.ToString()), q["connection"], q["token"]);
                        Json(ctx, new { guid = g, request = Requests[g], connections = sent });
                        return;
                    }
                case "push":
                    {
                        string body = ReadBody(ctx.Request);
                        var a = !string.IsNullOrWhiteSpace(body) ? JArray.Parse(body) : q["guid"] != null ? new JArray(q["guid"]) : new JArray();
                        Json(ctx, new { connections = Push(q["method"], a, q["connection"], q["token"]) });
                        return;
                    }
                case "answers":
                    lock (Sync)
                    {
                        int since = int.TryParse(q["since"], out var n) ? n : 0;
                        Json(ctx, Answers.Where(r => (int)r["Seq"] > since
                            && (q["request"] == null || (string)r["HubRequestId"] == q["request"])
                            && (q["job"] == null || (string)r["JobWorkerTaskRecId"] == q["job"])
                            && (q["endpoint"] == null || string.Equals((string)r["Endpoint"], q["endpoint"], StringComparison.OrdinalIgnoreCase))).ToList());
                    }
                    return;
                case "rows":
                    {
                        string table = q["table"], rows = TablePath(table ?? "", ".rows.jsonl"), cols = TablePath(table ?? "", ".columns.json");
                        if (table == null || !File.Exists(rows)) { Reply(ctx, 404, JsonConvert.SerializeObject("No rows for table " + table)); return; }
                        lock (Sync)
                            Json(ctx, new { table, columns = JToken.Parse(File.ReadAllText(cols)), rows = File.ReadAllLines(rows).Where(l => l.Length > 0).Select(JToken.Parse).ToList() });
                        return;
                    }
                case "tokens":
                    lock (Sync)
                    {
                        if (q["add"] != null) Tokens.Add(q["add"]);
                        if (q["remove"] != null) Tokens.Remove(q["remove"]);
                        Json(ctx, Tokens.ToList());
                    }
                    return;
                case "status":
                    lock (Sync)
                        Json(ctx, new
                        {
                            tokens = Tokens.ToList(),
                            registrations = Registrations.Values.Select(r => new { r.Token, r.MachineId, r.ConnectionId, MachineName = (string)r.Info?["MachineName"], Version = (string)r.Info?["Version"] }),
                            connections = Connections.Values.Select(c => new { c.Id, c.Active, c.Aborted, c.LastSeen, c.LastId }),
                            tables = TableRows
                        });
                    return;
            }
            Reply(ctx, 404, JsonConvert.SerializeObject("admin endpoints: request, run, push, answers, rows, tokens, status"));
        }

        // Registers a DataLoadInfo (JSON) under a guid, as the service does before it sends a hub message.
        static Guid AddRequest(string body, string guid)
        {
            var info = string.IsNullOrWhiteSpace(body) ? new JObject() : JObject.Parse(body);
            var g = guid != null ? Guid.Parse(guid) : Guid.NewGuid();
            lock (Sync)
            {
                if (info["TalvoLioHubRequestId"] == null) info["TalvoLioHubRequestId"] = g.ToString();
                if (info["TalvoLioSessionKey"] == null) info["TalvoLioSessionKey"] = "session-" + g.ToString("N");
                if (info["DataLoadTable"] == null) info["DataLoadTable"] = "load_" + g.ToString("N");
                if (((long?)info["JobWorkerTaskRecId"] ?? 0) == 0) info["JobWorkerTaskRecId"] = ++NextJobId;
                Requests[g] = info;
            }
            Console.WriteLine($"[request] {g}: {info.ToString(Formatting.None)}");
            return g;
        }

        // Queues a hub message for the chosen connection, or for every live connection a loader registered.
        static List<string> Push(string method, JArray args, string connection, string token)
        {
            if (string.IsNullOrEmpty(method)) throw new ArgumentException("method is required");
            var sent = new List<string>();
            lock (Sync)
            {
                IEnumerable<string> ids = connection != null ? new[] { connection }
                    : token != null ? Registrations.Values.Where(r => r.Token == token).Select(r => r.ConnectionId)
                    : Registrations.Values.Select(r => r.ConnectionId);
                foreach (var id in ids.Distinct())
                    if (id != null && Connections.TryGetValue(id, out var c) && c.Active)
                    {
                        var m = new JObject { ["H"] = "dataloaderhub", ["M"] = method, ["A"] = args };
                        c.Messages.Add(new KeyValuePair<long, string>(++c.LastId, m.ToString(Formatting.None)));
                        if (c.Messages.Count > 1000) c.Messages.RemoveAt(0);
                        sent.Add(id);
                    }
                Monitor.PulseAll(Sync);
            }
            Console.WriteLine($"[push] {method}({args.ToString(Formatting.None)}) -> {(sent.Count == 0 ? "no live connection" : string.Join(", ", sent))}");
            return sent;
        }

        static void SendConnectionChecks()
        {
            List<string> ids;
            lock (Sync) ids = Registrations.Values.Select(r => r.ConnectionId).Distinct().ToList();
            foreach (var id in ids) Push("ConnectionCheck", new JArray(Guid.NewGuid().ToString()), id, null);
        }

        // ---------------------------------------------------------------- SignalR 2 server side

        static HubConnection Conn(string token)
        {
            // The connection token is the connection id; a token the server does not know (for
            // instance after a restart) gets fresh state, as SignalR keeps none it cannot rebuild.
            string id = token ?? "";
            lock (Sync)
            {
                if (!Connections.TryGetValue(id, out var c)) Connections[id] = c = new HubConnection { Id = id };
                c.LastSeen = DateTime.UtcNow;
                return c;
            }
        }

        static string Batch(HubConnection c, long after, bool init)
        {
            var o = new JObject { ["C"] = c.LastId.ToString() };
            if (init) o["S"] = 1;
            o["M"] = new JArray(c.Messages.Where(m => m.Key > after).Select(m => JToken.Parse(m.Value)));
            return o.ToString(Formatting.None);
        }

        static void SignalR(HttpListenerContext ctx, string action)
        {
            var q = ctx.Request.QueryString;
            string transport = q["transport"];
            long.TryParse(q["messageId"], out long after);
            switch (action)
            {
                case "negotiate":
                    {
                        // The new id is also handed out as ConnectionToken. SignalR 2 instead
                        // issues a protected token that differs from the connection id, so clients
                        // here can put the bare id in connectionToken.
                        var id = Guid.NewGuid().ToString();
                        lock (Sync) Connections[id] = new HubConnection { Id = id };
                        Console.WriteLine($"[signalr] negotiate {q["connectionData"]} -> connection {id}");
                        // TryWebSockets is fixed at false here, so a client never attempts the
                        // webSockets transport. SignalR 2 offers WebSockets wherever its host
                        // supports them.
                        Json(ctx, new
                        {
                            Url = "/signalr",
                            ConnectionToken = id,
                            ConnectionId = id,
                            KeepAliveTimeout = 20.0,
                            DisconnectTimeout = 30.0,
                            ConnectionTimeout = 110.0,
                            TryWebSockets = false,
                            ProtocolVersion = q["clientProtocol"] ?? "1.5",
                            TransportConnectTimeout = 5.0,
                            LongPollDelay = 0.0
                        });
                        return;
                    }
                case "ping": Json(ctx, new { Response = "pong" }); return;
                case "start": Conn(q["connectionToken"]); Json(ctx, new { Response = "started" }); return;
                case "abort":
                    {
                        var c = Conn(q["connectionToken"]);
                        lock (Sync) { c.Aborted = true; Monitor.PulseAll(Sync); }
                        Console.WriteLine($"[signalr] abort {c.Id}");
                        Reply(ctx, 200, "");
                        return;
                    }
                case "send":
                    {
                        Conn(q["connectionToken"]);
                        // Body is form-encoded: data={"H":hub,"M":method,"A":[args],"I":id}
                        var form = ReadBody(ctx.Request);
                        var data = form.Split('&').Select(p => p.Split(new[] { '=' }, 2))
                            .Where(p => p[0] == "data").Select(p => Uri.UnescapeDataString(p[1].Replace('+', ' '))).FirstOrDefault();
                        var inv = JObject.Parse(data ?? "{}");
                        Record("hub:" + (string)inv["M"], inv["A"], new JObject { ["Hub"] = inv["H"], ["Connection"] = q["connectionToken"] }, null);
                        // The reply carries only the invocation id: no hub method runs, and the
                        // call is just recorded. A SignalR 2 hub runs the method and also returns
                        // its result or error in the reply.
                        Json(ctx, new { I = (string)inv["I"] });
                        return;
                    }
                case "connect":
                case "reconnect":
                case "poll":
                    if (transport == "serverSentEvents") { EventStream(ctx, Conn(q["connectionToken"]), after, action == "connect"); return; }
                    // Only longPolling and serverSentEvents are served, and any other transport,
                    // such as webSockets or foreverFrame, gets 400. SignalR 2 serves those too.
                    if (transport != "longPolling") { Reply(ctx, 400, JsonConvert.SerializeObject("Transport " + transport + " is not supported.")); return; }
                    {
                        var c = Conn(q["connectionToken"]);
                        if (action == "connect") Console.WriteLine($"[signalr] connect {c.Id} (longPolling)");
                        string reply;
                        lock (Sync)
                        {
                            if (after > c.LastId) c.LastId = after;
                            if (action != "connect")
                            {
                                // A poll is held for at most 25 seconds, although the negotiate
                                // reply advertises a ConnectionTimeout of 110. SignalR 2 holds a
                                // long poll open for up to ConnectionTimeout before answering
                                // empty.
                                var until = DateTime.UtcNow.AddSeconds(25);
                                while (!c.Aborted && c.LastId <= after && DateTime.UtcNow < until)
                                    Monitor.Wait(Sync, until - DateTime.UtcNow);
                            }
                            c.LastSeen = DateTime.UtcNow;
                            reply = Batch(c, after, action == "connect");
                        }
                        Reply(ctx, 200, reply);
                        return;
                    }
            }
            Reply(ctx, 404, JsonConvert.SerializeObject("Unknown SignalR request " + action));
        }

        static void EventStream(HttpListenerContext ctx, HubConnection c, long after, bool init)
        {
            Console.WriteLine($"[signalr] {(init ? "connect" : "reconnect")} {c.Id} (serverSentEvents)");
            var res = ctx.Response;
            res.ContentType = "text/event-stream";
            res.SendChunked = true;
            res.Headers["Cache-Control"] = "no-cache";
            var o = res.OutputStream;
            void Write(string data) { var b = Encoding.UTF8.GetBytes("data: " + data + "\n\n"); o.Write(b, 0, b.Length); o.Flush(); }
            lock (Sync) c.OpenStreams++;
            try
            {
                Write("initialized");
                string first;
                lock (Sync) { if (after > c.LastId) c.LastId = after; first = Batch(c, after, init); after = c.LastId; }
                Write(first);
                while (true)
                {
                    string next = null;
                    lock (Sync)
                    {
                        if (c.LastId <= after && !c.Aborted) Monitor.Wait(Sync, TimeSpan.FromSeconds(10));
                        if (c.Aborted) break;
                        if (c.LastId > after) { next = Batch(c, after, false); after = c.LastId; }
                        c.LastSeen = DateTime.UtcNow;
                    }
                    Write(next ?? "{}"); // "{}" is the keep-alive
                }
            }
            catch (Exception) { }
            finally
            {
                lock (Sync) c.OpenStreams--;
                try { o.Close(); } catch { }
            }
        }
    }
}
