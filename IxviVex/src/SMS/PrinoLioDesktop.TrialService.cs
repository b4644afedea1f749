/*
 * Static helpers for a desktop trial and messaging client: a lookup from region code to support
 * contact details, HTTP calls that create or fetch a trial account, send SMS messages and email,
 * and check for software updates, plus a local file log of account settings. Each network method
 * builds its own HttpClient with the full endpoint as BaseAddress and sends to an empty relative
 * path, so the base address alone decides the target. Fields of AccountSettings such as trialType,
 * email and id choose the endpoints and payloads. The shared PrinoLioDesktop.atInstall flag
 * changes what the support lookup returns, and SaveAccount's file is the only thing kept between
 * calls.
 */
using IxviVex;
using IxviVex.Properties;
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

using Act.UI;
using Act.UI.Email;
using PrinoLio.Models;
using Act.Framework;
using Act.Framework.Phones;
using Act.Framework.Entities;
using Act.Framework.Preferences;

using Newtonsoft.Json;
using System.Net.Http;
using System.Net.Http.Headers;

namespace IxviVex.SMS
{
    internal partial class PrinoLioDesktop
    {
        /// <summary>
        /// Builds a new regionalSupport on each call from a region code. Matching is exact and
        /// case-sensitive, so "UK" is not the same code as "uk" and falls to the default block.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public regionalSupport GetSupportLinks(string myRegion)
        {
            bool inInstall = PrinoLioDesktop.atInstall;

            // While the shared install flag is set, the region passed in is ignored and the "ie"
            // contacts are returned.
            if (inInstall)
                myRegion = "ie";

            // The default label shares a block with "uksd-nb", but in C# the position of default
            // does not affect matching. "pl-fr", "uk-vfd", "pl", "uksd-vfd", "uk", "uk-fr" and
            // "uk-sd" still reach their own blocks. Only codes listed nowhere, null included, get
            // the uksd-nb contacts.
            switch (myRegion)
            {
                // uk-nb
                case "uk-nb":
                    #region // uk-nb
                    return new regionalSupport()
                    {
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        mmSupport = "65646"
                    };
                    #endregion

                // uksd-fr
                case "uksd-fr":
                    #region // uksd-fr
                    return new regionalSupport()
                    {
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        mmSupport = "65646"
                    };
                    #endregion

                // uksd
                case "uksd":
                    #region // uksd
                    return new regionalSupport()
                    {
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        mmSupport = "65646"
                    };
                    #endregion

                // ie
                case "ie":
                    #region // ie
                    // Unlike the UK-style blocks, "ie" fills actSupport instead of emailSupport,
                    // and uses one number for its sms, phone and mm entries.
                    return new regionalSupport()
                    {
                        smsSupport = "+353818275200",
                        actPhone = "+353818275200",
                        actSupport = "https://prinoliocouk.zendesk.com/hc/en-ie/requests/new",
                        mmSupport = "+353818275200"
                    };
                    #endregion

                // uksd-nb
                case "uksd-nb":
                default:
                    #region // uksd-nb
                    return new regionalSupport()
                    {
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        mmSupport = "65646"
                    };
                    #endregion

                // pl-fr
                case "pl-fr":
                    #region // pl-fr
                    // Apart from "uk", this is the only block that fills the French fields
                    // together with the standard sms, phone, email and mm ones.
                    return new regionalSupport()
                    {
                        actFrenchPhone = "+48718457384",
                        actFrenchSupport = "https://prinoliocouk.zendesk.com/hc/fr/requests/new",
                        smsFrenchSupport = "+48718457384",
                        smsSupport = "+48718457384",
                        actPhone = "+48718457384",
                        emailSupport = "feedback.pl@prinolio.pl",
                        mmSupport = "+48718457384"
                    };
                    #endregion

                // uk-vfd, pl
                case "uk-vfd":
                case "pl":
                    #region // uk-vfd
                    // Sets the French fields and actSupport, but leaves smsSupport, actPhone and
                    // emailSupport at whatever regionalSupport gives them by default.
                    return new regionalSupport()
                    {
                        actFrenchPhone = "+442030000149",
                        actFrenchSupport = "https://prinoliocouk.zendesk.com/hc/fr/requests/new",
                        smsFrenchSupport = "646 646",
                        actSupport = "https://prinoliocouk.zendesk.com/hc/fr/requests/new",
                        mmSupport = "65646"
                    };
                    #endregion

                // uksd-vfd
                case "uksd-vfd":
                    #region // uksd-vfd
                    return new regionalSupport()
                    {
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        mmSupport = "65646"
                    };
                    #endregion

                // uk
                case "uk":
                    #region // uk
                    // "uk" is the one block that sets all eight fields.
                    return new regionalSupport()
                    {
                        actFrenchPhone = "+442030000149",
                        actFrenchSupport = "https://prinoliocouk.zendesk.com/hc/fr/requests/new",
                        smsFrenchSupport = "646 646",
                        smsSupport = "646 646",
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        actSupport = "https://prinoliocouk.zendesk.com/hc/requests/new",
                        mmSupport = "65646"
                    };
                    #endregion

                // uk-fr, uk-sd
                case "uk-fr":
                case "uk-sd":
                    #region // uk-fr
                    return new regionalSupport()
                    {
                        actPhone = "+442030000149",
                        emailSupport = "feedback.uk@prinolio.co.uk",
                        smsSupport = "646 646",
                        mmSupport = "65646"
                    };
                    #endregion
            }
        }

        /// <summary>
        /// Sends the account, as text from AccountSettings.ToString, as a JSON body to the
        /// account-create endpoint. The task completes once the POST has returned. The value handed
        /// back is the AccountSettings built at the top, not data read from the response.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<AccountSettings> CreateTrial(AccountSettings account)
        {
            bool aCreation = true;
            AccountSettings sAccount = new AccountSettings();
            StringContent httpContent = new StringContent(account.ToString(), System.Text.Encoding.UTF8, "application/json");

            if (aCreation)
            {
                string trialURI = "https://trial-service.example/trace/seed/anAccountCreate";
                // PostAsync gets an empty relative URI, so the request goes to the base address
                // exactly as written.
                HttpResponseMessage erply = await new HttpClient { BaseAddress = new Uri(trialURI) }.PostAsync("", httpContent);
            }

            return sAccount;
        }

        /// <summary>
        /// Looks up a trial by sending only two fields, account.email as emailAddress and
        /// account.id as accountId, in an anonymous JSON object. Like CreateTrial, it returns the
        /// AccountSettings constructed at the start of the method.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<AccountSettings> GetTrial(AccountSettings account)
        {
            bool getTrial = true;
            AccountSettings sAccount = new AccountSettings();

            if (getTrial)
            {
                string trialURI = "https://trial-service.example/trace/seed/anAccountGet";

                StringContent httpContent =
                    new StringContent(JsonConvert.SerializeObject(new { emailAddress = account.email, accountId = account.id }), Encoding.UTF8, "application/json");
                HttpResponseMessage erply = await new HttpClient { BaseAddress = new Uri(trialURI) }.PostAsync("", httpContent);
                // The response body is read as text here, whatever the HTTP status.
                string result = await erply.Content.ReadAsStringAsync();
            }

            return sAccount;
        }

        /// <summary>
        /// A non-null myLocation wins over the stored settings location. If both are null, string
        /// concatenation inserts an empty string, leaving an empty path segment before "/check".
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<SoftwareUpdate> CheckForUpdate(string myLocation)
        {
            string whoAmI = PrinoLioDesktop.instance?.settings?.location;

            if (myLocation != null)
                whoAmI = myLocation;

            // Example: a location of "uk" gives .../PrinoLioUK/uk/check.
            string csUpdate = " https://trial-service.example/trace/seed/PrinoLioUK/" + whoAmI + "/check";

            // GetStringAsync throws HttpRequestException on a non-success status. Otherwise the
            // body is deserialized into SoftwareUpdate, and a JSON literal null yields null.
            var result = await new HttpClient { BaseAddress = new Uri(csUpdate) }.GetStringAsync("");
            return JsonConvert.DeserializeObject<SoftwareUpdate>(result);
        }

        /// <summary>
        /// Posts one message to an endpoint chosen by trialType. Only "Act" and "sms" match,
        /// compared exactly. Any other value, null included, leaves myTarget empty, so the post
        /// goes to the bare api base path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<string> SendTrial(sms newMessage, AccountSettings account)
        {
            string myTarget = "";

            if (account.trialType == "Act")
                myTarget = "seed/AnActSend";

            if (account.trialType == "sms")
                myTarget = "seed/AnSmsSend";

            // The body is whatever sms.ToString returns, labelled as JSON.
            var httpContent = new StringContent(newMessage.ToString(), Encoding.UTF8, "application/json");

            // A two-second limit applies. If it is exceeded, the awaited task is cancelled with
            // TaskCanceledException instead of returning text.
            HttpResponseMessage erply = await new HttpClient
            {
                Timeout = TimeSpan.FromSeconds(2.0),
                BaseAddress = new Uri("https://api.example/trace/" + myTarget)
            }.PostAsync("", httpContent);

            // The response body is returned for any status, because the status code is never
            // checked.
            return await erply.Content.ReadAsStringAsync();
        }


        /// <summary>
        /// Uses the same endpoint rules as the single-message overload, but sends the whole list in
        /// one request. That is why it allows two minutes instead of two seconds.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<string> SendTrial(List<sms> newMessages, AccountSettings account)
        {
            string myTarget = "";

            if (account.trialType == "Act")
                myTarget = "seed/AnActSend";

            if (account.trialType == "sms")
                myTarget = "seed/AnSmsSend";

            // JsonConvert writes the list as a JSON array. An empty list is sent as "[]".
            var httpContent = new StringContent(JsonConvert.SerializeObject(newMessages), Encoding.UTF8, "application/json");

            HttpResponseMessage erply = await new HttpClient
            {
                Timeout = TimeSpan.FromMinutes(2.0),
                BaseAddress = new Uri("https://api.example/trace/" + myTarget)
            }.PostAsync("", httpContent);

            return await erply.Content.ReadAsStringAsync();
        }


        /// <summary>
        /// Builds the endpoint from trialType plus "Email". For example, "sms" gives a final
        /// segment "smsEmail", and a null trialType gives just "Email". The email is serialized
        /// with indentation.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<string> SendEmail(AccountSettings account, EmailMessage newEmail)
        {
            StringContent httpContent = new StringContent
            (
                JsonConvert.SerializeObject(newEmail, Formatting.Indented), Encoding.UTF8, "application/json"
            );

            string baseURI = "https://api.example/trace/" + account.trialType + "Email";

            // The using block disposes the client after the post completes.
            using (var httpClient = new HttpClient { BaseAddress = new Uri(baseURI) })
            {
                HttpResponseMessage result = await httpClient.PostAsync("", httpContent);
                // Returns the text form of the request that was sent (method, URI and headers),
                // not the response body or status.
                return result.RequestMessage.ToString();
            }
        }


        /// <summary>
        /// Appends the account as indented JSON to Temp.json under the roaming application-data
        /// folder, then returns the same reference it was given. There is no await, so the work
        /// finishes synchronously before the task is returned.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static public async Task<AccountSettings> SaveAccount(AccountSettings account)
        {
            #region // save account to csAccount

            // save account settings
            AccountSettings csAccount = account;

            string json = JsonConvert.SerializeObject(csAccount, Formatting.Indented);

            // Save it to the roaming directory
            string csDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

            // make sure the directory is planted
            csDirectory = $"{csDirectory}\\IxviVex\\PrinoLio\\";

            // CreateDirectory does nothing when the folder already exists, so it runs on every
            // call before the file is opened.
            System.IO.Directory.CreateDirectory(csDirectory);
            string csFile = Path.Combine(csDirectory, "Temp.json");

            // Write JSON to file.
            using (StreamWriter file = (File.Exists(csFile)) ? File.AppendText(csFile) : File.CreateText(csFile))
            {
                // Each save adds one object followed by a comma and CRLF. After two saves, the
                // file holds two objects separated by ",\r\n", plus a trailing comma. TrimEnd
                // drops trailing whitespace so the comma sits right after the closing brace.
                file.Write(json.TrimEnd() + ",\r\n");
            }

            #endregion

            return csAccount;
        }
    }
}
