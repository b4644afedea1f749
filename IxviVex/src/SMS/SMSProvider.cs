/*
 * Sends SMS and handles replies through the MessageMedia client library and the static
 * ActTest.SinchSMS helper, with credentials taken from PrinoLioDesktop.instance. SendMessage posts
 * one message as JSON through SinchSMS, while SendMessages groups messages into pages and posts
 * them with a MessageMedia client; both attach serialized MetaData to each message.
 * CheckForReplies, ExtractMetaData and ConfirmReply fetch replies, read the contact and reply
 * address back out of their metadata, and acknowledge them. validateAccount probes credentials
 * against a regional or default URL and saves the one that works. Each client factory rewrites the
 * static MessageMedia Configuration, so that state is shared by every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using MessageMedia.Messages;
using MessageMedia.Messages.Exceptions;

namespace IxviVex.SMS {
    class SMSProvider
    {

        public string ProviderName { get; set; }
        public int? MaxMessagesPerSend { get; set; } = null;
        public string NewAccountURL { get; set; }
        public string TrialAccountURL { get; set; }
        


        /// <summary>
        /// Passed to each MessageMedia client built here as its HMAC-versus-basic authentication
        /// choice.
        /// </summary>
        bool useHmacAuthenication = true;   

        public bool SupportsReplies { get; set; } = false;

        public string SupportUrl = null;

        /// <summary>
        /// Static fields are initialized before any instance exists, so this picks up
        /// defaultAPIUrl's value even though that field is declared below. Within this class, only
        /// SendMessage's client reads it.
        /// </summary>
        public string smsApiUrl = defaultAPIUrl;

        public static string defaultAPIUrl = "https://api.messagemedia.com";

        /// <summary>
        /// Sets only the provider description; SupportUrl keeps null and smsApiUrl keeps the
        /// default address.
        /// </summary>
        public SMSProvider(  
            string smsProviderName = "MessageMedia",  
            int?   maxMessagesPerSend = null,
            bool   supportsReplies = true,
            string newAccountUrl = "https://hub.messagemedia.com/register/act",
            string trialAccountUrl = null
            ) {            
            this.MaxMessagesPerSend  = maxMessagesPerSend;
            this.NewAccountURL       = newAccountUrl;
            this.ProviderName        = smsProviderName;
            this.SupportsReplies     = supportsReplies;
            this.TrialAccountURL     = trialAccountUrl;

        }

        public void SetCredentials (string username, string password) {
            
        }

        /// <summary>
        /// A number that starts with "+" but not with "+countryCode" loses its "+" and any leading
        /// zeros and gets the country code in front. With 61, "+0412" becomes "+61412". Numbers
        /// without "+", or already starting with "+61", come back unchanged. A null rawNumber
        /// throws at StartsWith.
        /// </summary>
        static string formatPhoneNumber(string rawNumber, int countryCode) {
            if (rawNumber.StartsWith("+") && false == rawNumber.StartsWith(string.Format("+{0}", countryCode)))
                return string.Format("+{0}{1}", 
                    countryCode, 
                    rawNumber.Substring(1).TrimStart(new char[] { '0' })
                );
            else
                return rawNumber;

        }


        /// <summary>
        /// Sends one SMS through ActTest.SinchSMS and returns a locally made GUID string when the
        /// response echoes at least one message. Every failure returns null with errorMessage also
        /// null, so callers must test the return value; errorMessage is "" only on success.
        /// </summary>
        public string SendMessage(string phoneNumber, string messageText, Act.Framework.Contacts.Contact recipient, out string errorMessage) {

            // Made before sending and only logged and returned; the request never carries it.
            Guid? guid = Guid.NewGuid();

            // Unlike the batch path, this metadata includes accountId, and replyEmail comes from
            // getMyReplyToEmailAddress.
            MetaData meta = new MetaData() 
            {
                accountId = PrinoLioDesktop.instance.settings.accountId,
                dbUserId = Act.UI.ActApplication.Instance.ActFramework.CurrentUser.ID,
                dbName = Act.UI.ActApplication.Instance.ActFramework.CurrentDatabase,
                dbUser = Act.UI.ActApplication.Instance.ActFramework.CurrentUser.DisplayName,
                contactId = recipient.ID.ToString("d"),
                contactName = recipient.FullName,
                contactCompany = recipient.Company,
                replyEmail = PrinoLioDesktop.instance.getMyReplyToEmailAddress()
            };

            // Default settings keep nulls, so unset fields such as historyId and replyTypeId go
            // out as JSON nulls. SendMessages drops them instead.
            string mdata = Newtonsoft.Json.JsonConvert.SerializeObject(meta);

            Logging.WriteLine(mdata);

            var req = new MessageMedia.Messages.Models.SendMessagesRequest()
            {
                Messages = new List<MessageMedia.Messages.Models.Message>()
                        {
                            new MessageMedia.Messages.Models.Message()
                            {
                                Content = messageText,
                                DeliveryReport = false,
                                DestinationNumber = phoneNumber,
                                Format = MessageMedia.Messages.Models.FormatEnum.SMS,
                                Metadata = MessageMedia.Messages.Utilities.APIHelper.JsonDeserialize<Object>(mdata, null)
                            }
                        }
            };


            MessageMedia.Messages.MessageMediaMessagesClient client;
            // Besides building a client, this points the static Configuration.BaseUri at
            // smsApiUrl.
            client = this.NewMessageMediaMessagesClient(
                PrinoLioDesktop.instance.settings.key,
                PrinoLioDesktop.instance.settings.GetSecret(),
                useHmacAuthenication,
                this.smsApiUrl
            );

            // The static helper needs its key, secret and URL set before SendMessagesAsync. The
            // URL here is the stored one from GetMySMSUrl, not smsApiUrl.
            ActTest.SinchSMS.SetCredentials(
                PrinoLioDesktop.instance.settings.key,
                PrinoLioDesktop.instance.settings.GetSecret(),
                PrinoLioDesktop.instance.GetMySMSUrl()
                );


            try
            {
                // The helper takes the request as a JSON string; null members are left out.
                String j = Newtonsoft.Json.JsonConvert.SerializeObject(req, Newtonsoft.Json.Formatting.None, new Newtonsoft.Json.JsonSerializerSettings
                {
                    NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                });

                // .Result blocks the calling thread until the post completes, and a fault inside
                // the task arrives as the AggregateException caught below.
                var r = ActTest.SinchSMS.SendMessagesAsync ( j ).Result ;


                System.Console.WriteLine(r);

                MessageMedia.Messages.Models.SendMessagesResponse resp = Newtonsoft.Json.JsonConvert.DeserializeObject<MessageMedia.Messages.Models.SendMessagesResponse>(r);


                // A null response, or one with no messages, falls through to the null return.
                // Unparsable text throws and is swallowed by the last catch.
                if (resp != null && resp.Messages != null && resp.Messages.Count > 0)
                {
                    errorMessage = "";
                    Logging.WriteLine(string.Format("Send successful: {0:d}", guid));
                    return guid.Value.ToString("d");
                }
            }
            catch (MessageMedia.Messages.Exceptions.APIException e)
            {
                Logging.WriteLine(e.Message + e.ResponseCode.ToString()  + e.HttpContext.ToString());
            }
            catch (AggregateException aggregateException)
            {
                // Only an inner 400 exception is reported, both to the log and in a MessageBox.
                // Any other inner exception is dropped.
                if (aggregateException.InnerException != null)
                {
                    if (aggregateException.InnerException is MessageMedia.Messages.Exceptions.SendMessages400ResponseException)
                    {
                        Logging.WriteLine("Send failed- " + ((MessageMedia.Messages.Exceptions.SendMessages400ResponseException)aggregateException.InnerException).ErrorMessage);
                        MessageBox.Show("Send failed- " + ((MessageMedia.Messages.Exceptions.SendMessages400ResponseException)aggregateException.InnerException).ErrorMessage);
                    }
                }
            }
            catch(Exception)
            {
            }


            // Reached on every failure path. errorMessage stays null even after a 400 was shown to
            // the user.
            errorMessage = null;
            return null;

        }

        /// <summary>
        /// Page size for SendMessages: with 250 messages, requests of 100, 100 and 50 are sent.
        /// </summary>
        static int sendPageSize = 100;

        /// <summary>
        /// A 400 on the first page throws; a 400 on a later page stops the send and returns the
        /// pages already sent. totalSent counts only messages the service echoed back.
        /// </summary>
        public List<MessageMedia.Messages.Models.Message> SendMessages(List <sms> messages, out int totalSent) {

            // Collects what each page's response echoes back. It is the return value, and whether
            // it is empty decides if a 400 throws or returns the partial result.
            List<MessageMedia.Messages.Models.Message> messagesSent = new List<MessageMedia.Messages.Models.Message>();

            MessageMedia.Messages.MessageMediaMessagesClient client;
            // One client serves all pages. Building it also sets the static Configuration.BaseUri
            // to the same URL.
            client = this.NewMessageMediaMessagesClient(
                PrinoLioDesktop.instance.settings.key,
                PrinoLioDesktop.instance.settings.GetSecret(),
                useHmacAuthenication,
                // The address the account was validated at (Settings.smsApiUrl), as single sends use.
                PrinoLioDesktop.instance.GetMySMSUrl());

            var req = new MessageMedia.Messages.Models.SendMessagesRequest()
            {
                Messages = new List<MessageMedia.Messages.Models.Message>()
            };

            int pageSize = sendPageSize;
            int sendCount = messages.Count ;

            totalSent = 0 ;

            foreach ( var sms in messages )
            {

                // Unlike SendMessage, accountId is left out, and replyEmail comes from
                // settings.emailAddress.
                MetaData meta = new MetaData()
                {

                    dbUserId = Act.UI.ActApplication.Instance.ActFramework.CurrentUser.ID,
                    dbName = Act.UI.ActApplication.Instance.ActFramework.CurrentDatabase,
                    dbUser = Act.UI.ActApplication.Instance.ActFramework.CurrentUser.DisplayName,
                    contactId = sms.contactId,
                    contactName = sms.contactName,
                    contactCompany = sms.contactCompany ,
                    replyEmail = PrinoLioDesktop.instance.settings.emailAddress
                };


                // Nulls are dropped, so the metadata JSON carries only the fields that were set.
                string mdata = Newtonsoft.Json.JsonConvert.SerializeObject(meta, Newtonsoft.Json.Formatting.None, new Newtonsoft.Json.JsonSerializerSettings
                {
                    NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                });

                Logging.WriteLine(mdata);

                req.Messages.Add (
                               new MessageMedia.Messages.Models.Message()
                               {
                                   Content = sms.message,
                                   DeliveryReport = false,
                                   DestinationNumber = sms.phoneNumber,
                                   Format = MessageMedia.Messages.Models.FormatEnum.SMS,
                                   Metadata = MessageMedia.Messages.Utilities.APIHelper.JsonDeserialize<object>(mdata, null)
                               }
                );

                // Sends when the page fills. With exactly 100 messages the page goes out here and
                // the request is reset, so the final block finds it empty and sends nothing more.
                if (req.Messages.Count == pageSize)
                {
                    try
                    {
                        var response = client.Messages.SendMessages(req);

                        // Counts the messages the response returned, not the ones queued.
                        totalSent += response.Messages.Count;

                        messagesSent.AddRange(response.Messages);

                        // A new request is needed because the sent one still holds this page's
                        // messages.
                        req = new MessageMedia.Messages.Models.SendMessagesRequest()
                        {
                            Messages = new List<MessageMedia.Messages.Models.Message>()
                        };
                    }
                    catch (MessageMedia.Messages.Exceptions.SendMessages400ResponseException ex)
                    {
                        Logging.WriteLine("Error: " + ex.ErrorMessage);
                        // Earlier pages stay sent and counted in totalSent; this page and every
                        // later message go unsent.
                        if (messagesSent.Count > 0) return messagesSent;
                        throw new Exception(ex.ErrorMessage);
                    }
                }
            }

            try
            {
                // Sends the remainder, which is smaller than a page. It is skipped when the input
                // is empty or a multiple of 100, so an empty list returns an empty result without
                // any call.
                if (req.Messages.Count > 0)
                {
                    var response = client.Messages.SendMessages(req);

                    totalSent += response.Messages.Count;

                    messagesSent.AddRange(response.Messages);
                }

                Logging.WriteLine(string.Format("Messages Sent: {0}", messagesSent.Count));

                return messagesSent;

            }
            catch (MessageMedia.Messages.Exceptions.SendMessages400ResponseException ex)
            {
                Logging.WriteLine("Error : " + ex.ErrorMessage);
                if (messagesSent.Count > 0) return messagesSent;
                // Rethrown as a plain Exception that carries only the service's error text, so
                // callers no longer see the 400 type.
                throw new Exception(ex.ErrorMessage);
            }
            catch (MessageMedia.Messages.Exceptions.APIException ex)
            {
                // Other refusals (e.g. 401 for wrong credentials) are logged as the single send logs them.
                Logging.WriteLine("Error : " + ex.Message + ex.ResponseCode.ToString() + ex.HttpContext);
                // Rethrows with the original type and stack. Pages already sent are not returned
                // on this path, even when some exist.
                throw;
            }

        }

        /// <summary>
        /// Both outputs start as "" and stay that way when Metadata is not a JObject. When it is a
        /// JObject but lacks a key, that output becomes null, because the indexer returns null and
        /// the string cast keeps it.
        /// </summary>
        public void ExtractMetaData ( MessageMedia.Messages.Models.Reply r,  out string contactId, out string replyEmail) {
            contactId = replyEmail = "";
            var obj = (r.Metadata as Newtonsoft.Json.Linq.JObject);
            if (obj != null)
            {
               
                contactId = ((string)obj["contactId"]);
                replyEmail = ((string)obj["replyEmail"]);
            }
        }

        /// <summary>
        /// Fetches pending replies through the static SinchSMS helper, using the stored key, secret
        /// and URL; .Result blocks. Nothing here catches, so failures reach the caller. A null
        /// response or zero replies gives an empty list.
        /// </summary>
        public List<MessageMedia.Messages.Models.Reply> CheckForReplies()
        {

            Logging.WriteLine("Checking for replies");


            ActTest.SinchSMS.SetCredentials(
                PrinoLioDesktop.instance.settings.key,
                PrinoLioDesktop.instance.settings.GetSecret(),
                PrinoLioDesktop.instance.GetMySMSUrl()
                );

            var resp = ActTest.SinchSMS.CheckRepliesAsync().Result;


            if ( resp != null && resp.Replies.Count > 0)

            {
                return resp.Replies;
            }
            else
                return new List<MessageMedia.Messages.Models.Reply>() ;

        }

        
        /// <summary>
        /// Matches the region name exactly, case included: "Canada" gives the US endpoint, while
        /// "Spain" or null falls to the default. defaultUrl is always set to the same address as
        /// defaultAPIUrl.
        /// </summary>
        public string GetMessageMediaUrl ( string region, out string defaultUrl )
        {

         
            defaultUrl = "https://api.messagemedia.com";

            switch (region)
            {
                case "Australia":
                case "New Zealand":
                    return "https://au.app.api.sinch.com";

                case "United States":
                case "Canada":
                    return "https://us.app.api.sinch.com";

                case "Belgium":
                case "Français":
                case "France":
                case "Deutsch":
                case "Germany":
                case "Netherlands":
                case "Republic of Ireland":
                case "United Kingdom":
                    return "https://eu.app.api.sinch.com";
                default:
                    return defaultUrl;
            }
        }

        /// <summary>
        /// A blank apiUrl is replaced by the region's URL; that URL is tried first, then the
        /// default one.
        /// </summary>
        public bool validateAccount ( string key, string secret, bool useHmac, string apiUrl, string smsRegion )
        {
            if (string.IsNullOrWhiteSpace(apiUrl))
                apiUrl = GetMessageMediaUrl(smsRegion, out string x);

            if (!string.IsNullOrWhiteSpace(apiUrl))  // first we try special url, then do default api url if this doesnt connect.
            {
                // For example, with region "France" and no URL, the EU endpoint is tried first and
                // then defaultAPIUrl; the result is true if either passes. The probe that succeeds
                // saves its URL through SetMySMSUrl.
                if (validateAccount(key, secret, useHmac, apiUrl) == false) {
                    if (validateAccount(key, secret, useHmac, defaultAPIUrl) == false) {
                        return false;
                    }
                }
                return true;
            }
            return false;
        }
        

        /// <summary>
        /// Tests the credentials by calling CheckReplies against apiUrl through the static
        /// MessageMedia Configuration. The earlier BaseUri is restored only on failure, so after
        /// success the global base URI stays at apiUrl.
        /// </summary>
        public bool validateAccount ( string key, string secret, bool useHmac, string apiUrl )
        {
            string origApiUrl = MessageMedia.Messages.Configuration.BaseUri;

            // A 400 earns one more attempt. The loop sets BaseUri to apiUrl again, so the retry
            // repeats the same address and credentials, and a second 400 returns false.
            bool triedOlderApi = false ;

            while (true)
            {
                try
                {
                    // Clears credentials left in the static configuration by an earlier client
                    // before the new one is made.
                    MessageMedia.Messages.Configuration.BasicAuthUserName = "";
                    MessageMedia.Messages.Configuration.BasicAuthPassword = "";
                    MessageMedia.Messages.Configuration.HmacAuthUserName = "";
                    MessageMedia.Messages.Configuration.HmacAuthPassword = "";
                    MessageMedia.Messages.Configuration.BaseUri = apiUrl;
                    
                    var client = this.NewMessageMediaMessagesClient(key, secret, useHmac, apiUrl);

                    // This call is the test: reaching the next line means the service accepted the
                    // key and secret.
                    var resp = client.Replies.CheckReplies();


                    client = null;
                    // Saves the base URI that worked.
                    PrinoLioDesktop.instance.SetMySMSUrl(MessageMedia.Messages.Configuration.BaseUri);
                    return true;
                }
                catch (MessageMedia.Messages.Exceptions.SendMessages400ResponseException)
                {


                    MessageMedia.Messages.Configuration.BaseUri = origApiUrl ;

                    if (triedOlderApi == false)
                    {
                        triedOlderApi = true ; // immediately before we try it, as we want to control this only being tried once.    
                        continue ;
                    }

                    return false;

                }
                catch (Exception)
                {
                    // Any other failure, such as a network error or a non-400 refusal, restores
                    // the earlier BaseUri and returns false with no retry.
                    MessageMedia.Messages.Configuration.BaseUri = origApiUrl;

                    return false;
                }
            }

        }


        /// <summary>
        /// Posts a confirm-as-received request for one reply ID through SinchSMS. Every exception
        /// is swallowed, including the one from .Value when ReplyId is null, so callers get no sign
        /// of failure.
        /// </summary>
        public void ConfirmReply ( MessageMedia.Messages.Models.Reply r )
        {

            try
            { 
            
                var req = new MessageMedia.Messages.Models.ConfirmRepliesAsReceivedRequest()
                {
                    ReplyIds = new List<string> () { r.ReplyId.Value.ToString("d") }
                };



               ActTest.SinchSMS.SetCredentials(
                    PrinoLioDesktop.instance.settings.key,
                    PrinoLioDesktop.instance.settings.GetSecret(),
                    PrinoLioDesktop.instance.GetMySMSUrl()
                    );

                string j = Newtonsoft.Json.JsonConvert.SerializeObject(req, Newtonsoft.Json.Formatting.None, new Newtonsoft.Json.JsonSerializerSettings
                {
                    NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                });


                var resp = ActTest.SinchSMS.ConfirmReplyAsync(j ).Result;


                
            }
            catch  {  
            }

        }

        // SMS Provider methods
        public bool validateAccount(string key, string secret, bool useHmac)
        {
            // Tests credentials by fetching delivery reports from whatever BaseUri the static
            // configuration holds now, because the three-argument factory does not set it. Any
            // exception gives false.
            try
            {
                Configuration.BasicAuthUserName = "";
                Configuration.BasicAuthPassword = "";
                Configuration.HmacAuthUserName = "";
                Configuration.HmacAuthPassword = "";

                MessageMediaMessagesClient newClient = NewMessageMediaMessagesClient(key, secret, useHmac);
                newClient.DeliveryReports.CheckDeliveryReports();
                newClient = null;
                return true;
            }
            catch (SendMessages400ResponseException)
            {
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Clears stored passwords but leaves BaseUri unchanged, so the client uses the last
        /// configured address.
        /// </summary>
        private MessageMediaMessagesClient NewMessageMediaMessagesClient(string key, string secret, bool useHmac)
        {
            MessageMediaMessagesClient client = null;
            MessageMedia.Messages.Configuration.BasicAuthPassword = MessageMedia.Messages.Configuration.BasicAuthPassword = "";
            MessageMedia.Messages.Configuration.HmacAuthPassword = MessageMedia.Messages.Configuration.HmacAuthPassword = "";
            client = new MessageMediaMessagesClient(key, secret, useHmac);
            return (client);
        }

        /// <summary>
        /// Clears the basic and HMAC user names and passwords and sets the static BaseUri to apiUrl
        /// before building the client. Clients created later in the process read these same static
        /// values.
        /// </summary>
        MessageMedia.Messages.MessageMediaMessagesClient NewMessageMediaMessagesClient (  string key, string secret, bool useHmac, string apiUrl )
        {
            MessageMedia.Messages.Configuration.BasicAuthUserName = MessageMedia.Messages.Configuration.BasicAuthPassword = "";
            MessageMedia.Messages.Configuration.HmacAuthUserName = MessageMedia.Messages.Configuration.HmacAuthPassword = "";
            MessageMedia.Messages.Configuration.BaseUri = apiUrl;

            return new MessageMedia.Messages.MessageMediaMessagesClient(key, secret, useHmac);
        }
               

    }
}
