/*
 * Sends GET, POST, PUT and DELETE requests through HttpClient and returns either the raw response
 * or its body as a string. The public wrappers build an Authorization header: Basic from a
 * username and password or from a pre-encoded string, or Bearer from a token. They pass it to one
 * core method per verb, and each core method builds and sends a fresh request and lets any failure
 * reach the caller. Only the GET core sets the process-wide TLS protocol list; the other verbs run
 * with whatever value is current at that moment.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;

namespace IxviVex
{
    /// <summary>
    /// Holds no fields, so calls share no state of their own; the only thing that carries over
    /// between calls is ServicePointManager.SecurityProtocol, set by the GET core.
    /// </summary>
    class RestAPI
    {
        #region Public

        #region Get

        public static async System.Threading.Tasks.Task<HttpResponseMessage> GetHttpResponse(string url)
        {
            // The nulls select the private core overload with no Authorization header and no extra
            // header, so only Accept: application/json is added.
            return await GetHttpResponse(url, null, null, null);
        }

        public static async System.Threading.Tasks.Task<HttpResponseMessage> GetHttpResponseWithBasicAuth(string url, string username, string password)
        {
            // For username "user" and password "pw", the string "user:pw" is passed through
            // Act.Shared.Encoding.Base64.Encode and its result becomes the Basic credential.
            return await GetHttpResponse(url, new AuthenticationHeaderValue("Basic", Act.Shared.Encoding.Base64.Encode(username + ":" + password)));
        }

        public static async System.Threading.Tasks.Task<HttpResponseMessage> GetHttpResponseWithBasicAuth(string url, string encodedCredentials)
        {
            // The string is used verbatim as the credential, so the caller must supply the
            // already-encoded form; nothing here encodes or checks it.
            return await GetHttpResponse(url, new AuthenticationHeaderValue("Basic", encodedCredentials));
        }

        public async static System.Threading.Tasks.Task<HttpResponseMessage> GetHttpResponseWithBearerToken(string url, string token, string additionalHeader = null, string additionalHeaderValue = null)
        {
            // The extra header is added only when its name is not blank.
            return await GetHttpResponse(url, new AuthenticationHeaderValue("Bearer", token), additionalHeader, additionalHeaderValue);
        }

        /// <summary>
        /// Core of every GET: builds one request with a JSON Accept header, the optional
        /// Authorization header and the optional extra header, then sends it on a new HttpClient.
        /// </summary>
        private async static System.Threading.Tasks.Task<HttpResponseMessage> GetHttpResponse(string url, AuthenticationHeaderValue authHeader, string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;

            try
            {
                var client = new HttpClient();

                // SecurityProtocol is a static, process-wide setting. Assigning it here changes
                // the allowed protocols for every later connection in the process, including POST,
                // PUT and DELETE calls made afterwards.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                HttpRequestMessage request;

                request = new HttpRequestMessage(HttpMethod.Get, url);
                // GET always asks for JSON; unlike the other verbs, it has no parameter to change
                // the Accept value.
                request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                if (authHeader != null)
                    request.Headers.Authorization = authHeader;

                // A blank name skips the header. HttpRequestHeaders.Add rejects content-header
                // names such as Content-Type, and that exception propagates to the caller.
                if (!string.IsNullOrWhiteSpace(additionalHeader))
                    request.Headers.Add(additionalHeader, additionalHeaderValue);

                // The send finishes before the method continues; a failure surfaces from Wait
                // wrapped in an AggregateException, and that wrapper is what the rethrow passes
                // on.
                var responseTask = client.SendAsync(request);
                responseTask.Wait();
                response = responseTask.Result;
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
            }

            // The response is returned unread and its status is not checked, so 4xx and 5xx
            // answers come back as ordinary responses; disposing it is left to the caller.
            return response;
        }

        /// <summary>
        /// Reads the whole body as text whatever the status code, so an error body is returned
        /// exactly like a success body.
        /// </summary>
        private async static System.Threading.Tasks.Task<string> GetHttpResponseContent(string url, AuthenticationHeaderValue authHeader)
        {
            HttpResponseMessage response = null;
            string responseContent = null;

            try
            {
                response = await RestAPI.GetHttpResponse(url, authHeader);

                responseContent = await response.Content.ReadAsStringAsync();
            }
            finally
            {
            }

            return responseContent;
        }

        #endregion

        #region Post

        /// <summary>
        /// Basic-auth POST with no extra header; the body and its media type pass straight to the
        /// core.
        /// </summary>
        public async static System.Threading.Tasks.Task<HttpResponseMessage> PostHttpResponseWithBasicAuth(string url, string username, string password, string content, string contentType = "application/json")
        {
            return await PostHttpResponse(url, new AuthenticationHeaderValue("Basic", Act.Shared.Encoding.Base64.Encode(username + ":" + password)), content, contentType);
        }

        /// <summary>
        /// Core of every POST: contentType sets both the Accept header and the body's media type.
        /// Because SendAsync is awaited, a send failure is rethrown as the original exception
        /// rather than an AggregateException.
        /// </summary>
        public static async System.Threading.Tasks.Task<HttpResponseMessage> PostHttpResponse(string url, AuthenticationHeaderValue authHeader, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;

            try
            {
                var client = new HttpClient();

                HttpRequestMessage request;

                request = new HttpRequestMessage(HttpMethod.Post, url);
                // A blank contentType drops the Accept header entirely.
                if (!string.IsNullOrWhiteSpace(contentType))
                    request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(contentType));


                if (authHeader != null)
                    request.Headers.Authorization = authHeader;

                // Null, empty or whitespace-only content sends the request with no body, so no
                // Content-Type header goes out either.
                if (!string.IsNullOrWhiteSpace(content))
                    request.Content = new StringContent(content, System.Text.Encoding.UTF8, contentType);

                if (!string.IsNullOrWhiteSpace(additionalHeader))
                    request.Headers.Add(additionalHeader, additionalHeaderValue);

                // The response is returned with its status unchecked, as in the GET core.
                response = await client.SendAsync(request);
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
            }

            return response;
        }

        public async static System.Threading.Tasks.Task<HttpResponseMessage> PostHttpResponseWithBearerToken(string url, string token, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            return await PostHttpResponse(url, new AuthenticationHeaderValue("Bearer", token), content, contentType, additionalHeader, additionalHeaderValue);
        }

        /// <summary>
        /// Chains the POST core and returns the body text, whatever status the server answered
        /// with.
        /// </summary>
        private async static System.Threading.Tasks.Task<string> PostHttpResponseContent(string url, AuthenticationHeaderValue authHeader, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;
            string responseContent = null;

            try
            {
                response = await RestAPI.PostHttpResponse(url, authHeader, content, contentType, additionalHeader, additionalHeaderValue);

                responseContent = await response.Content.ReadAsStringAsync();
            }
            finally
            {
            }

            return responseContent;
        }

        #endregion

        #region Put
        /// <summary>
        /// Same steps as the POST core but with the PUT verb; it is reached only through
        /// PutHttpResponseContent and PutHttpResponseWithBearerToken.
        /// </summary>
        private async static System.Threading.Tasks.Task<HttpResponseMessage> PutHttpResponse(string url, AuthenticationHeaderValue authHeader, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;

            try
            {
                var client = new HttpClient();

                HttpRequestMessage request;

                request = new HttpRequestMessage(HttpMethod.Put, url);
                if (!string.IsNullOrWhiteSpace(contentType))
                    request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(contentType));


                if (authHeader != null)
                    request.Headers.Authorization = authHeader;

                if (!string.IsNullOrWhiteSpace(content))
                    request.Content = new StringContent(content, System.Text.Encoding.UTF8, contentType);

                if (!string.IsNullOrWhiteSpace(additionalHeader))
                    request.Headers.Add(additionalHeader, additionalHeaderValue);

                response = await client.SendAsync(request);
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
            }

            return response;
        }

        /// <summary>
        /// Takes a ready-made header, so a null authHeader sends the PUT without any Authorization
        /// header.
        /// </summary>
        public async static System.Threading.Tasks.Task<string> PutHttpResponseContent(string url, AuthenticationHeaderValue authHeader, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;
            string responseContent = null;

            try
            {
                response = await RestAPI.PutHttpResponse(url, authHeader, content, contentType, additionalHeader, additionalHeaderValue);

                responseContent = await response.Content.ReadAsStringAsync();
            }
            finally
            {
            }

            return responseContent;
        }

        /// <summary>
        /// Wraps the token as a Bearer header; the extra header and content rules are those of the
        /// PUT core.
        /// </summary>
        public async static System.Threading.Tasks.Task<HttpResponseMessage> PutHttpResponseWithBearerToken(string url, string token, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            return await PutHttpResponse(url, new AuthenticationHeaderValue("Bearer", token), content, contentType, additionalHeader, additionalHeaderValue);
        }

        #endregion

        #region Delete

        /// <summary>
        /// Basic-auth DELETE. The content, if not blank, travels as a request body with the given
        /// media type.
        /// </summary>
        public async static System.Threading.Tasks.Task<HttpResponseMessage> DeleteHttpResponseWithBasicAuth(string url, string username, string password, string content, string contentType = "application/json")
        {
            return await DeleteHttpResponse(url, new AuthenticationHeaderValue("Basic", Act.Shared.Encoding.Base64.Encode(username + ":" + password)), content, contentType);
        }

        public static async System.Threading.Tasks.Task<HttpResponseMessage> DeleteHttpResponse(string url, AuthenticationHeaderValue authHeader, string content, string contentType = "application/json", string additionalHeader = null, string additionalHeaderValue = null)
        {
            HttpResponseMessage response = null;

            try
            {
                var client = new HttpClient();

                HttpRequestMessage request;

                // A body is attached to DELETE in the same way as for POST and PUT, whenever
                // content is not blank.
                request = new HttpRequestMessage(HttpMethod.Delete, url);
                if (!string.IsNullOrWhiteSpace(contentType))
                    request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(contentType));

                if (authHeader != null)
                    request.Headers.Authorization = authHeader;

                if (!string.IsNullOrWhiteSpace(content))
                    request.Content = new StringContent(content, System.Text.Encoding.UTF8, contentType);

                if (!string.IsNullOrWhiteSpace(additionalHeader))
                    request.Headers.Add(additionalHeader, additionalHeaderValue);

                // Like GET, this blocks until the send completes, and any failure arrives wrapped
                // in an AggregateException.
                var responseTask = client.SendAsync(request);
                responseTask.Wait();
                response = responseTask.Result;
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
            }

            // The response is returned unread and unchecked; the caller reads the status and
            // disposes it.
            return response;
        }

        #endregion

        #endregion
    }
}
