// Stand-in for the SMS gateway (MessageMedia REST API): an HTTP server on 127.0.0.1 that checks
// the account's HMAC or Basic auth, stores the messages it accepts and lists the replies queued
// through its test request until they are confirmed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SmsGateway
{
    /// <summary>
    /// POST /v1/messages, GET /v1/replies, POST /v1/replies/confirmed, GET /v1/delivery_reports
    /// (authenticated); POST /test/replies {"message_id","source_number","content"} queues a
    /// phone's reply to a sent message; GET /test/messages lists what was sent.
    /// </summary>
    public class GatewayServer
    {
        HttpListener listener;
        string key, secret;

        /// <summary>Accepted messages as sent, plus "message_id" and "status".</summary>
        public List<JObject> Messages { get; } = new List<JObject>();
        /// <summary>Replies not yet confirmed.</summary>
        public List<JObject> Replies { get; } = new List<JObject>();

        public void Start(int port, string key, string secret)
        {
            this.key = key;
            this.secret = secret;
            listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Close();
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { return; }
                try { Handle(ctx); }
                catch (Exception ex) { Answer(ctx, 500, new JObject { ["message"] = ex.Message }); }
            }
        }

        void Handle(HttpListenerContext ctx)
        {
            var rq = ctx.Request;
            byte[] body;
            using (var ms = new MemoryStream())
            {
                rq.InputStream.CopyTo(ms);
                body = ms.ToArray();
            }
            string route = rq.HttpMethod + " " + rq.Url.AbsolutePath.TrimEnd('/');
            Console.WriteLine(route);

            if (route.StartsWith("GET /v1/") || route.StartsWith("POST /v1/"))
            {
                if (!Authorised(rq, body))
                {
                    Answer(ctx, 401, new JObject { ["message"] = "Unauthorized" });
                    return;
                }
            }
            JObject json = null;
            if (rq.HttpMethod == "POST")
            {
                try { json = JsonConvert.DeserializeObject<JObject>(Encoding.UTF8.GetString(body), new JsonSerializerSettings { DateParseHandling = DateParseHandling.None }); }
                catch (JsonException) { }
                if (json == null) { Answer(ctx, 400, Invalid("Request body is not a JSON object")); return; }
            }

            lock (Messages)
            {
                switch (route)
                {
                    case "POST /v1/messages": SendMessages(ctx, json); break;
                    // Replies listed here exist only once POST /test/replies has queued them,
                    // since no phone can answer. Each stays listed until a confirm names its
                    // reply_id.
                    case "GET /v1/replies": Answer(ctx, 200, new JObject { ["replies"] = new JArray(Replies) }); break;
                    case "POST /v1/replies/confirmed": ConfirmReplies(ctx, json); break;
                    // Always an empty list here, unlike the MessageMedia API, which lists the
                    // delivery reports that are still awaiting confirmation.
                    case "GET /v1/delivery_reports": Answer(ctx, 200, new JObject { ["delivery_reports"] = new JArray() }); break;
                    case "POST /test/replies": QueueReply(ctx, json); break;
                    case "GET /test/messages": Answer(ctx, 200, new JObject { ["messages"] = new JArray(Messages) }); break;
                    default: Answer(ctx, 404, new JObject { ["message"] = "Not found" }); break;
                }
            }
        }

        void SendMessages(HttpListenerContext ctx, JObject json)
        {
            var list = json["messages"] as JArray;
            var details = new List<string>();
            if (list == null || list.Count == 0)
                details.Add("messages: at least one message is required");
            else
                for (int i = 0; i < list.Count; i++)
                {
                    if (string.IsNullOrEmpty((string)list[i]["content"]))
                        details.Add("messages[" + i + "].content: required");
                    if (!Regex.IsMatch((string)list[i]["destination_number"] ?? "", @"^\+?[0-9]{4,15}$"))
                        details.Add("messages[" + i + "].destination_number: not a valid phone number");
                }
            if (details.Count > 0)
            {
                Answer(ctx, 400, Invalid("Invalid message", details.ToArray()));
                return;
            }
            var accepted = new JArray();
            foreach (JObject m in list)
            {
                var stored = (JObject)m.DeepClone();
                stored["message_id"] = Guid.NewGuid().ToString("d");
                stored["status"] = "queued";
                Messages.Add(stored);
                accepted.Add(stored.DeepClone());
            }
            Answer(ctx, 202, new JObject { ["messages"] = accepted });
        }

        void ConfirmReplies(HttpListenerContext ctx, JObject json)
        {
            var ids = (json["reply_ids"] as JArray)?.Select(t => Guid.TryParse((string)t, out Guid g) ? g : (Guid?)null).ToList();
            if (ids == null || ids.Count == 0 || ids.Contains(null))
            {
                Answer(ctx, 400, Invalid("reply_ids must list reply ids"));
                return;
            }
            // Ids that match no queued reply are ignored and still get a 202. For example,
            // confirming one known id and one unknown id removes only the known reply.
            Replies.RemoveAll(r => ids.Contains(Guid.Parse((string)r["reply_id"])));
            Answer(ctx, 202, new JObject());
        }

        /// <summary>A phone answers a sent message: the reply carries that message's metadata.</summary>
        void QueueReply(HttpListenerContext ctx, JObject json)
        {
            var message = Messages.FirstOrDefault(m => Guid.TryParse((string)json["message_id"], out Guid g) && (string)m["message_id"] == g.ToString("d"));
            if (message == null || string.IsNullOrEmpty((string)json["content"]))
            {
                Answer(ctx, 400, Invalid("message_id must name a sent message and content is required"));
                return;
            }
            var reply = new JObject
            {
                ["reply_id"] = Guid.NewGuid().ToString("d"),
                ["message_id"] = message["message_id"],
                ["date_received"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ"),
                ["source_number"] = (string)json["source_number"] ?? message["destination_number"],
                ["content"] = json["content"],
                ["metadata"] = message["metadata"]?.DeepClone()
            };
            Replies.Add(reply);
            Answer(ctx, 201, reply);
        }

        static JObject Invalid(string message, params string[] details)
            => new JObject { ["message"] = message, ["details"] = new JArray(details) };

        static void Answer(HttpListenerContext ctx, int status, JObject json)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(json.ToString(Formatting.None));
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        /// <summary>
        /// Basic: "key:secret". HMAC: username = key; the signature is
        /// Base64(HMAC-SHA1/SHA256(secret, the listed headers as "name: value" lines, request-line
        /// as "METHOD path HTTP/1.1", joined by "\n")); a body needs a matching signed Content-MD5.
        /// </summary>
        bool Authorised(HttpListenerRequest rq, byte[] body)
        {
            string auth = (rq.Headers["Authorization"] ?? "").Trim();
            if (auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            {
                try { return Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim())) == key + ":" + secret; }
                catch (FormatException) { return false; }
            }
            if (!auth.StartsWith("hmac username=", StringComparison.OrdinalIgnoreCase))
                return false;
            var p = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match m in Regex.Matches(auth, "([A-Za-z]+)=\"([^\"]*)\""))
                p[m.Groups[1].Value] = m.Groups[2].Value;
            if (!p.TryGetValue("username", out string user) || user != key || !p.ContainsKey("headers") || !p.ContainsKey("signature"))
                return false;

            var names = p["headers"].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            string md5 = names.FirstOrDefault(n => n.Equals("Content-MD5", StringComparison.OrdinalIgnoreCase));
            if (body.Length > 0 && (md5 == null || !BodyMatches(rq.Headers["Content-MD5"], body)))
                return false;
            var lines = new List<string>();
            foreach (string name in names)
            {
                string value = name == "request-line" ? null : rq.Headers[name];
                if (name != "request-line" && value == null)
                    return false;
                lines.Add(name == "request-line" ? rq.HttpMethod + " " + rq.RawUrl + " HTTP/1.1" : name + ": " + value);
            }
            byte[] secretBytes = Encoding.ASCII.GetBytes(secret);
            p.TryGetValue("algorithm", out string algorithm);
            using (HMAC hmac = algorithm == "hmac-sha1" ? new HMACSHA1(secretBytes) : algorithm == "hmac-sha256" ? new HMACSHA256(secretBytes) : null)
                return hmac != null && Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(string.Join("\n", lines)))) == p["signature"];
        }

        /// <summary>Hex MD5, either case, of the body's bytes or of its text as ASCII.</summary>
        static bool BodyMatches(string hex, byte[] body)
        {
            using (var h = MD5.Create())
            {
                Func<byte[], string> hash = b => string.Concat(h.ComputeHash(b).Select(x => x.ToString("x2")));
                return hex != null && (hex.Equals(hash(body), StringComparison.OrdinalIgnoreCase)
                    || hex.Equals(hash(Encoding.ASCII.GetBytes(Encoding.UTF8.GetString(body))), StringComparison.OrdinalIgnoreCase));
            }
        }
    }

    static class Program
    {
        /// <summary>SmsGateway.exe PORT KEY SECRET</summary>
        static int Main(string[] args)
        {
            if (args.Length != 3 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: SmsGateway.exe PORT KEY SECRET");
                return 2;
            }
            new GatewayServer().Start(port, args[1], args[2]);
            Console.WriteLine("SMS gateway stand-in listening on http://127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
