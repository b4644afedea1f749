/*
 * Sends SMS messages to a web service by serialising them to JSON and POSTing them with a Basic
 * authorization header built from the account id. The base URL comes from the account location. A
 * single message goes to the "new" endpoint and a list goes to "newmultiple". Each call awaits the
 * POST, then reads the response body synchronously. On failure both return a text holding the HTTP
 * status code and reason phrase.
 */
using IxviVex.Common;
using IxviVex.Common.Windows.Forms;
using Newtonsoft.Json;
using Act.Shared.Encoding;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Net.Mail;
using System.Threading.Tasks;
using System.Windows.Forms;


namespace IxviVex.SMS
{
    partial class PrinoLioDesktop
    {


        /// <summary>
        /// Returns null when the server reports success and an error text otherwise, so for this
        /// method a non-null result means the send failed.
        /// </summary>
        public static async Task<string> SendMessageCore(sms newMessage, AccountSettings account)
        {
            var url = GetPrinoLioUrl(account.location) + "new";
            var sendBody = JsonConvert.SerializeObject(newMessage);

            // The credentials are the account id plus a colon and an empty password, so id "abc"
            // is encoded from "abc:".
            var response = await RestAPI.PostHttpResponse(url,
                                 new AuthenticationHeaderValue("Basic", Base64.Encode(String.Format("{0}:", account.id))),
                                 sendBody,
                                 "application/x-www-form-urlencoded",
                                 null, null);

            if (response.IsSuccessStatusCode)
            {
                var responseText = response.Content.ReadAsStringAsync().Result;
                // The body is parsed as a JSON string literal, so a reply of "\"ok\"" yields ok.
                var messageResult = JsonConvert.DeserializeObject<string>(responseText);

                return response.IsSuccessStatusCode ? null : $"message sent" + messageResult;
            }
            else
            {
                var content = response.Content.ReadAsStringAsync().Result;
                // The error text uses only the status code and reason phrase, not the response
                // body.
                return String.Format("The request was not successful. Status Code {0}: {1}", response.StatusCode, response.ReasonPhrase);
            }
        }

        /// <summary>
        /// Sends the whole list as one JSON array in a single request; unlike the single send,
        /// success returns the server's parsed string instead of null.
        /// </summary>
        public static async Task<string> SendMessageBatch(List<sms> newMessages, AccountSettings account)
        {
            var url = GetPrinoLioUrl(account.location) + "newmultiple";
            var sendBody = JsonConvert.SerializeObject(newMessages);

            var response = await RestAPI.PostHttpResponse(url,
                                 new AuthenticationHeaderValue("Basic", Base64.Encode(String.Format("{0}:", account.id))),
                                 sendBody,
                                 "application/x-www-form-urlencoded",
                                 null, null);

            if (response.IsSuccessStatusCode)
            {
                var responseText = response.Content.ReadAsStringAsync().Result;
                var messageResult = JsonConvert.DeserializeObject<string>(responseText);
                return response.IsSuccessStatusCode ? messageResult : $"messages sent " + messageResult;
            }
            else
            {
                return String.Format("The request was not successful. Status Code {0}: {1}", response.StatusCode, response.ReasonPhrase);
            }
        }
    }
}
