using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using System.Text;
using System.Web;
using System.Security.Cryptography;
using Newtonsoft.Json;
using MessageMedia.Messages.Models;

namespace ActTest
{
    /// <summary>
    /// Static client for the text-message REST API. Credentials are held in static fields, so
    /// SetCredentials must run before any request, and the values are shared by all callers.
    /// </summary>
    class SinchSMS
    {
        private static string HmacAuthUserName = "";
        private static string HmacAuthPassword = "";
        private static string BaseUri = "";

        public static void SetCredentials(string key, string secret, string baseUrl)
        {
            HmacAuthUserName = key;
            HmacAuthPassword = secret;
            BaseUri = baseUrl;
        }

        public static Dictionary<string, string> GetAuthHeaders(string url, string baseUrl, string body = null)
        {
            // Hosts whose URL contains "eu." or "us." are signed with HMAC-SHA256, a capitalised
            // "Date" header and a lower-case UTF-8 body MD5. All other hosts use HMAC-SHA1, a
            // lower-case "date" header and an upper-case UTF-8 MD5.
            bool useHMAC256 = (url.Contains("eu.") || url.Contains("us."));
            Dictionary<string, string> headers = new Dictionary<string, string>();
            // RFC 1123 UTC time, e.g. "Tue, 10 Jun 2003 09:41:01 GMT". The same string goes into
            // the signature and the header, so the server compares it byte for byte.
            string dateHeader = DateTime.UtcNow.ToString("r");
            string bodyHash = string.Empty;
            string contentSignature = string.Empty;
            string headersToSign = "Date request-line";

            // Important - all of this was added to align the signature with the Sinch USA/EU apis!
            if (useHMAC256)
            {
                if (body != null)
                {
                    headersToSign = "Date Content-MD5 request-line";
                    bodyHash = GetMd5HashFor_UTF8(body).ToLower();
                    // The signed text puts the Content-MD5 line between the date line and the
                    // request line, so the trailing newline is part of the signature.
                    contentSignature = ("Content-MD5: " + bodyHash + "\n"); //The new line is essential
                    if (!string.IsNullOrEmpty(bodyHash))
                    {
                        headers.Add("Content-MD5", bodyHash);
                        if (!useHMAC256) headers.Add("content-length", body.Length.ToString()); //Could be wrong and is likely irrelevant!
                    }
                }

                string hmacEncoding = GetHmacEncodingFor(dateHeader, contentSignature, body, url, headers, baseUrl, useHMAC256);
                headers.Add("Date", dateHeader);

                // The headers list must name exactly the lines that GetHmacEncodingFor signed, and
                // in the same order. Content-MD5 appears only when there is a body.
                string authHeader = "hmac username=\"" + HmacAuthUserName + "\", algorithm=\"hmac-sha256\", headers=\"Date" + (body != null ? " Content-MD5" : "") + " request-line\", signature=\"" + hmacEncoding + "\"";

                headers.Add("Authorization", authHeader);

                return headers;
            }
            else
            {
                if (body != null)
                {
                    bodyHash = GetMd5HashFor(body);
                    contentSignature = ("Content-MD5: " + bodyHash + "\n"); //The new line is essential
                    if (!string.IsNullOrEmpty(bodyHash))
                    {
                        headers.Add("Content-MD5", bodyHash);
                        if (!useHMAC256) headers.Add("content-length", body.Length.ToString()); //Could be wrong and is likely irrelevant!
                    }
                }

                string hmacEncoding = GetHmacEncodingFor(dateHeader, contentSignature, body, url, headers, baseUrl, useHMAC256);
                headers.Add("date", dateHeader);

                string authHeader = "hmac username=\"" + HmacAuthUserName + "\", algorithm=\"hmac-sha1\", headers=\"date" + (body != null ? " Content-MD5" : "") + " request-line\", signature=\"" + hmacEncoding + "\"";

                headers.Add("Authorization", authHeader);

                return headers;
            }
        }

        /// <summary>
        /// The signed message is "Date: &lt;date&gt;\n[Content-MD5: &lt;hash&gt;\n]&lt;METHOD&gt;
        /// &lt;path&gt; HTTP/1.1". The path is the url with baseUrl removed, e.g. "/v1/messages".
        /// </summary>
        private static string GetHmacEncodingFor(string dateHeader, string contentSignature, string body, string url, Dictionary<string, string> headers, string baseUrl, bool useHMAC256)
        {
            string hmacMessage = "";

            if (useHMAC256)
            {
                // The method is inferred from the body: POST when the body is non-empty, GET
                // otherwise. It must match the method actually sent.
                hmacMessage = $"Date: {dateHeader}\n" + contentSignature + $"{(string.IsNullOrEmpty(body) ? "GET" : "POST")} {url.Replace(baseUrl, "")} HTTP/1.1";
                string secret = HmacAuthPassword;
                System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
                // The secret and message are converted with ASCII, so any non-ASCII character
                // becomes '?' before signing.
                byte[] keyByte = encoding.GetBytes(secret);
                using (var hmacsha256 = new HMACSHA256(keyByte))
                {
                    byte[] messageBytes = encoding.GetBytes(hmacMessage);
                    byte[] hashmessage = hmacsha256.ComputeHash(messageBytes);
                    return Convert.ToBase64String(hashmessage);
                }
            }
            else
            {
                hmacMessage = $"date: {dateHeader}\n" + contentSignature + $"{(string.IsNullOrEmpty(body) ? "GET" : "POST")} {url.Replace(baseUrl, "")} HTTP/1.1";
                string secret = HmacAuthPassword;
                System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
                byte[] keyByte = encoding.GetBytes(secret);
                using (var hmacSha1 = new HMACSHA1(keyByte))
                {
                    byte[] messageBytes = encoding.GetBytes(hmacMessage);
                    byte[] hashmessage = hmacSha1.ComputeHash(messageBytes);
                    return Convert.ToBase64String(hashmessage);
                }
            }
        }


        private static string GetMd5HashFor(string input)
        {
            MD5 md5Hasher = MD5.Create();
            byte[] data = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(input));

            // Create a new Stringbuilder to collect the bytes
            // and create a string.
            StringBuilder sBuilder = new StringBuilder();

            // Loop through each byte of the hashed data 
            // and format each one as a hexadecimal string.
            for (int i = 0; i < data.Length; i++)
            {
                // "X2" writes upper-case hex, e.g. byte 0xAB becomes "AB". This non-regional path
                // sends that upper-case form as is.
                sBuilder.Append(data[i].ToString("X2")); //x2 is lower case // X2 is upper case
            }

            // Return the hexadecimal string.
            return sBuilder.ToString();
        }


        private static string GetMd5HashFor_UTF8(string input)
        {
            byte[] data = System.Text.Encoding.UTF8.GetBytes(input);
            using (MD5 md5 = MD5.Create())
            {

                byte[] hash = md5.ComputeHash(data);

                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < hash.Length; i++)
                {
                    sb.Append(hash[i].ToString("X2"));
                }

                return sb.ToString();

            }
        }


        /// <summary>
        /// Confirm the replies of the account - get back the list of confirmed numbers
        /// </summary>
        /// This indicates to Inbox whether recieved replies from mobile numbers
        /// should be automatically sent back to the account. Until a mobile number
        /// is confirmed, any inbound replies from that number will appear in Inbox
        /// up until their expiry time, which is set at the time of confirmation.
        ///
        /// - No value given for 'expires' implies the reply will expire immediately.
        /// - No value given for `numbers` will block further confirmations with
        /// any value.
        /// - Subsequent calls to confirm will overwrite all values, so always
        /// make the call to confirm with the most updated data.
        /// - Optional request parameters can be conveniently set using the Configuration class
        /// - These parameters can also be overridden for each method
        public static async Task<string> ConfirmReplyAsync(string body)
        {
            // the base uri for api requests
            string _baseUri = BaseUri;

            // prepare query string for API call
            System.Text.StringBuilder _queryBuilder = new System.Text.StringBuilder(_baseUri);
            // A trailing slash on BaseUri would produce "//v1/..." here, and the signed path would
            // then differ from the intended one.
            _queryBuilder.Append("/v1/replies/confirmed");


            string _queryUrl = _queryBuilder.ToString();
            // API call

            Dictionary<string, string> _headers = new Dictionary<string, string>();
            // The body passed here must be the exact string sent later, or the Content-MD5 and
            // signature will not match.
            GetAuthHeaders(_queryUrl, _baseUri, body).ToList().ForEach(x => _headers.Add(x.Key, x.Value));

            // Blocking on .Result inside an async method can deadlock when called from a UI thread
            // with a synchronization context.
            HttpResponseMessage response = PostHttpResponse(HttpMethod.Post, _queryUrl, _headers, body).Result;


            try
            {
                // Returns the raw response text for any status code. Errors come back as the
                // server's body and are not thrown.
                return response.Content.ReadAsStringAsync().Result;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }



        public static async Task<string> SendMessagesAsync(string body)
        {
            // the base uri for api requests
            string _baseUri = BaseUri;

            System.Text.StringBuilder _queryBuilder = new System.Text.StringBuilder(_baseUri);
            _queryBuilder.Append("/v1/messages");


            string _queryUrl = _queryBuilder.ToString();
            // API call

            Dictionary<string, string> _headers = new Dictionary<string, string>();
            GetAuthHeaders(_queryUrl, _baseUri, body).ToList().ForEach(x => _headers.Add(x.Key, x.Value));

            HttpResponseMessage response = PostHttpResponse(HttpMethod.Post, _queryUrl, _headers, body).Result;


            try
            {
                return response.Content.ReadAsStringAsync().Result;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }

        }


        /// <summary>
        /// Validate the account credentials against the API
        /// </summary>
        public static async Task<string> ValidateAccountAsync()
        {
            // the base uri for api requests
            string _baseUri = BaseUri;

            System.Text.StringBuilder _queryBuilder = new System.Text.StringBuilder(_baseUri);
            _queryBuilder.Append("/v1/replies");


            string _queryUrl = _queryBuilder.ToString();
            // API call

            Dictionary<string, string> _headers = new Dictionary<string, string>();
            GetAuthHeaders(_queryUrl, _baseUri).ToList().ForEach(x => _headers.Add(x.Key, x.Value));

            HttpResponseMessage response = PostHttpResponse(HttpMethod.Get, _queryUrl, _headers, null).Result;

            // Read response as a string.
            try
            {
                string responseJson = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                    return responseJson;

                CheckRepliesResponse responseReplies = JsonConvert.DeserializeObject<CheckRepliesResponse>(responseJson);

                // Returns null when the status is a success and the reply parses as a
                // CheckRepliesResponse, meaning the credentials are accepted. Otherwise it
                // returns the raw body for display.
                return responseReplies == null ? responseJson : null;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }



        public static async Task<CheckRepliesResponse> CheckRepliesAsync()
        {
            // the base uri for api requests
            string _baseUri = BaseUri;

            System.Text.StringBuilder _queryBuilder = new System.Text.StringBuilder(_baseUri);
            _queryBuilder.Append("/v1/replies");


            string _queryUrl = _queryBuilder.ToString();
            // API call

            Dictionary<string, string> _headers = new Dictionary<string, string>();
            GetAuthHeaders(_queryUrl, _baseUri).ToList().ForEach(x => _headers.Add(x.Key, x.Value));

            HttpResponseMessage response = PostHttpResponse(HttpMethod.Get, _queryUrl, _headers, null).Result;

            // Read response as a string.
            try
            {
                string responseJson = response.Content.ReadAsStringAsync().Result;

                CheckRepliesResponse responseReplies = JsonConvert.DeserializeObject<CheckRepliesResponse>(responseJson);

                return responseReplies;
            }
            catch (Exception ex)
            {
                // Rethrowing with "throw ex" resets the exception's stack trace.
                throw ex;
            }
        }

        #region Raw Request Handlers

        /// <summary>
        /// Sends one request. The headers dictionary must contain "Authorization", and also
        /// "Content-MD5" when content is non-empty; otherwise the indexer throws
        /// KeyNotFoundException.
        /// </summary>
        public static async Task<HttpResponseMessage> PostHttpResponse(
            HttpMethod method,
            string url,
            Dictionary<string, string> headers,
            string content,
            string contentType = "application/json",
            string additionalHeader = null,
            string additionalHeaderValue = null)
        {
            // A new HttpClient is created for every call and never disposed.
            HttpClient httpClient = new HttpClient();

            var request = new HttpRequestMessage(
                method,
                url
                );

            request.Headers.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
            // The Authorization value already starts with the "hmac" scheme, so it is added as is.
            request.Headers.TryAddWithoutValidation("Authorization", headers["Authorization"]);
            try
            {
                // Uses "Date" for regional hosts and falls back to "date" for the others. A
                // missing key throws, which the catch blocks absorb.
                request.Headers.Add("Date", headers["Date"]);
            }
            catch
            {
                try
                {
                    request.Headers.Add("date", headers["date"]);
                }
                catch
                {
                }
            }
            // Content is attached only when it is non-blank, matching the signer's rule that an
            // empty body means GET.
            if (!string.IsNullOrWhiteSpace(content))
            {
                request.Content = new StringContent(content, System.Text.Encoding.UTF8, contentType);
                request.Content.Headers.Add("Content-MD5", headers["Content-MD5"]);
            }

            var response = httpClient.SendAsync(request);
            response.Wait();
            return response.Result;
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Validates and processes the query into a string
        /// </summary>
        /// <param name="queryBuilder">Query in StringBuilder format to validate and process</param>
        /// <returns>Processed Query in string format</returns>
        public static string CleanUrl(StringBuilder queryBuilder)
        {
            //convert the StringBuilder to string
            string _query = queryBuilder.ToString();

            // ensure that the url has a protocol
            Match _match = Regex.Match(_query, "^https?://[^/]+");

            // Requires an http or https scheme followed by a host. Anything else throws
            // ArgumentException.
            if (!_match.Success)
                throw new System.ArgumentException("Invalid Url format.");

            //find the index of the ? for the start of the query
            int _index = _query.IndexOf('?');

            // separate the producol and hostname
            string _protocolAndHost = _match.Value;

            // separate the path and collapse repeated slashes
            string _path = _query.Substring(_protocolAndHost.Length, (_index == -1 ? _query.Length : _index) - _protocolAndHost.Length);
            _path = Regex.Replace(_path, "//+", "/");

            // separate the query
            string _queryString = _index == -1 ? "" : _query.Substring(_index);

            //processed query is the concatination of the processed protocol+hostname, 
            //processed path, and processed query.
            return (_protocolAndHost + _path + _queryString);
        }
        #endregion

    }
}
