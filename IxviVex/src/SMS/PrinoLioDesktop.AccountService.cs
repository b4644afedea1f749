/*
 * Calls a PrinoLio web service to fetch an account, update it, and post a message, taking the base
 * address from the account's location. Each request sends the account's actDbName and actUserId as
 * its credentials. The three methods report failure in different ways: lookup gives null, update
 * gives an AccountSettings whose error is set, and posting gives a status string and null on
 * success. The methods share no state and can be called in any order.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Act.Shared.Encoding;

namespace IxviVex.SMS
{
    partial class PrinoLioDesktop
    {
        public static async Task<AccountSettings> GetPrinoLioAccount(AccountSettings account)
        {
            // The endpoint path is appended directly to the location's base URL, with no separator
            // added here.
            string url = PrinoLioDesktop.GetPrinoLioUrl(account.location) + "v1/GetPrinoLioAccount";

            HttpResponseMessage response = null;
            string json = null;
            try
            {
                // actDbName is passed as the credential and actUserId as the query string, so the
                // service looks up the account by user id.
                response = await RestAPI.GetHttpResponseWithBasicAuth(url, account.actDbName, string.Format("x_actUserId={0}", account.actUserId));
                if (response.IsSuccessStatusCode)
                {
                    // Result blocks until the body has been read, then the body is mapped onto
                    // AccountSettings.
                    json = response.Content.ReadAsStringAsync().Result;
                    return JsonConvert.DeserializeObject<AccountSettings>(json);
                }
                else
                {
                    // Returns null on a non-success status, unlike ModifyPrinoLioAccount, which
                    // returns an object carrying an error.
                    return null;
                }
            }
            finally
            {
                url = null;
                response = null;
            }
        }

        public static async Task<AccountSettings> ModifyPrinoLioAccount(AccountSettings account)
        {
            using (var client = new HttpClient())
            {
                string url = PrinoLioDesktop.GetPrinoLioUrl(account.location) + "v1/ModifyPrinoLioAccount";
                client.DefaultRequestHeaders.Accept.Clear();
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Base64.Encode(String.Format("{0}:{1}", account.actDbName, account.actUserId)));

                // The whole account is sent as the request body, so every field, including error,
                // goes to the service.
                string json = JsonConvert.SerializeObject(account, Formatting.Indented);
                var response = await RestAPI.PostHttpResponse(url, new AuthenticationHeaderValue("Basic", Base64.Encode(string.Format("{0}:{1}", account.actDbName, account.actUserId))), json, "application/json", null, null);

                if (response.IsSuccessStatusCode)
                {
                    string responseJson = response.Content.ReadAsStringAsync().Result;

                    // If the body is not valid JSON, the exception message is put into error
                    // instead of being thrown, so callers must check error.
                    try
                    {
                        var toReturn = JsonConvert.DeserializeObject<AccountSettings>(responseJson);
                        return toReturn;
                    }
                    catch (Exception exception)
                    {
                        return new AccountSettings() { error = exception.Message };
                    }
                }
                else
                {
                    // Every non-success status gives the same message, so the status code is not
                    // kept.
                    var fail = new AccountSettings();
                    fail.error = "Connection error.";
                    return fail;
                }
            }
        }

        //Post email
        public static async Task<string> postSMS(EmailMessage newEmail, AccountSettings account)
        {
            HttpResponseMessage response;

            string url = PrinoLioDesktop.GetPrinoLioUrl(account.location) + "v1/postSMS";
            string json = JsonConvert.SerializeObject(newEmail);

            response = await RestAPI.PostHttpResponse(url, new AuthenticationHeaderValue("Basic", Base64.Encode(string.Format("{0}:{1}", account.actDbName, account.actUserId))), json, "application/json", null, null);

            if (response.IsSuccessStatusCode)
            {
                return null;
            }
            else
            {
                // The status is cast to its number, so a Not Found reply starts with "Return
                // status 404".
                return string.Format("Return status {0} {1}.", (int)response.StatusCode, response.Content);
            }
        }
    }
}
