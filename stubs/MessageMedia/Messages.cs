// Stand-in for the MessageMedia messages SDK: client, static configuration, controllers and
// exceptions the plug-in calls. Real HTTP against Configuration.BaseUri; HMAC-SHA1 auth when the
// client is built with useHmac, else Basic.
using System;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Text;
using MessageMedia.Messages.Controllers;
using MessageMedia.Messages.Exceptions;
using MessageMedia.Messages.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MessageMedia.Messages
{
    public static class Configuration
    {
        public static string BaseUri = "https://api.messagemedia.com";
        public static string BasicAuthUserName = "";
        public static string BasicAuthPassword = "";
        public static string HmacAuthUserName = "";
        public static string HmacAuthPassword = "";
    }

    /// <summary>Named by an alias only.</summary>
    public static class Constants
    {
    }

    public class MessageMediaMessagesClient
    {
        public MessagesController Messages { get; } = new MessagesController();
        public RepliesController Replies { get; } = new RepliesController();
        public DeliveryReportsController DeliveryReports { get; } = new DeliveryReportsController();

        /// <summary>The credentials go into the shared static Configuration, as every call reads them there.</summary>
        public MessageMediaMessagesClient(string authUserName, string authPassword, bool useHmacAuth)
        {
            if (useHmacAuth)
            {
                Configuration.HmacAuthUserName = authUserName;
                Configuration.HmacAuthPassword = authPassword;
            }
            else
            {
                Configuration.BasicAuthUserName = authUserName;
                Configuration.BasicAuthPassword = authPassword;
            }
        }
    }
}

namespace MessageMedia.Messages.Controllers
{
    public class MessagesController
    {
        public SendMessagesResponse SendMessages(SendMessagesRequest body)
            => JsonConvert.DeserializeObject<SendMessagesResponse>(Api.Call(HttpMethod.Post, "/v1/messages", body));
    }

    /// <summary>
    /// Only CheckReplies is offered here; the SDK's RepliesController also has
    /// ConfirmRepliesAsReceived, so this stub cannot send a ConfirmRepliesAsReceivedRequest.
    /// </summary>
    public class RepliesController
    {
        public CheckRepliesResponse CheckReplies()
            => JsonConvert.DeserializeObject<CheckRepliesResponse>(Api.Call(HttpMethod.Get, "/v1/replies", null));
    }

    public class DeliveryReportsController
    {
        public CheckDeliveryReportsResponse CheckDeliveryReports()
            => JsonConvert.DeserializeObject<CheckDeliveryReportsResponse>(Api.Call(HttpMethod.Get, "/v1/delivery_reports", null));
    }

    static class Api
    {
        static readonly HttpClient http = new HttpClient();

        /// <summary>Sends one request and returns the body of a 2xx answer; a 400 throws
        /// SendMessages400ResponseException, any other status APIException.</summary>
        internal static string Call(HttpMethod method, string path, object body)
        {
            var req = new HttpRequestMessage(method, Configuration.BaseUri + path);
            req.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            string json = body == null ? null : JsonConvert.SerializeObject(body, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
            if (json != null)
                req.Content = new StringContent(json, Encoding.UTF8, "application/json");

            if (!string.IsNullOrEmpty(Configuration.HmacAuthUserName))
            {
                // Signed text: "date: <date>\n[content-md5: <md5>\n]<METHOD> <path> HTTP/1.1".
                string date = DateTime.UtcNow.ToString("r"), names = "date", signed = "date: " + date + "\n";
                if (json != null)
                {
                    string md5;
                    using (var h = MD5.Create())
                        md5 = string.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(json)).Select(b => b.ToString("x2")));
                    req.Content.Headers.TryAddWithoutValidation("Content-MD5", md5);
                    names += " content-md5";
                    signed += "content-md5: " + md5 + "\n";
                }
                signed += method.Method + " " + req.RequestUri.PathAndQuery + " HTTP/1.1";
                string signature;
                using (var hmac = new HMACSHA1(Encoding.ASCII.GetBytes(Configuration.HmacAuthPassword ?? "")))
                    signature = Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(signed)));
                req.Headers.TryAddWithoutValidation("Date", date);
                req.Headers.TryAddWithoutValidation("Authorization", string.Format(
                    "hmac username=\"{0}\", algorithm=\"hmac-sha1\", headers=\"{1} request-line\", signature=\"{2}\"",
                    Configuration.HmacAuthUserName, names, signature));
            }
            else
            {
                req.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(
                    Encoding.UTF8.GetBytes(Configuration.BasicAuthUserName + ":" + Configuration.BasicAuthPassword)));
            }

            using (HttpResponseMessage resp = http.SendAsync(req).GetAwaiter().GetResult())
            {
                string text = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult();
                int code = (int)resp.StatusCode;
                string context = method.Method + " " + req.RequestUri + " -> " + code + " " + text;
                if (code == 400)
                    throw new SendMessages400ResponseException(context, text);
                if (code < 200 || code > 299)
                    throw new APIException("HTTP Response Not OK", code, context);
                return text;
            }
        }
    }
}

namespace MessageMedia.Messages.Utilities
{
    public static class APIHelper
    {
        public static T JsonDeserialize<T>(string json, JsonConverter converter = null)
        {
            if (string.IsNullOrWhiteSpace(json))
                return default(T);
            return converter == null ? JsonConvert.DeserializeObject<T>(json) : JsonConvert.DeserializeObject<T>(json, converter);
        }
    }
}

namespace MessageMedia.Messages.Exceptions
{
    /// <summary>
    /// HttpContext is plain text here, holding the request line, status and body. In the SDK it is
    /// an object that carries the request and the response.
    /// </summary>
    public class APIException : Exception
    {
        public int ResponseCode { get; }
        /// <summary>The request line and the answer, as text.</summary>
        public string HttpContext { get; }

        public APIException(string reason, int responseCode, string httpContext) : base(reason)
        {
            ResponseCode = responseCode;
            HttpContext = httpContext;
        }
    }

    public class SendMessages400ResponseException : APIException
    {
        /// <summary>The answer's "message", followed by its "details".</summary>
        public string ErrorMessage { get; }

        public SendMessages400ResponseException(string httpContext, string body) : base("Bad Request", 400, httpContext)
        {
            try
            {
                var o = JObject.Parse(body);
                ErrorMessage = (string)o["message"];
                if (o["details"] is JArray d && d.Count > 0)
                    ErrorMessage += ": " + string.Join("; ", d.Select(x => (string)x));
            }
            catch (JsonException)
            {
                ErrorMessage = body;
            }
        }
    }
}
