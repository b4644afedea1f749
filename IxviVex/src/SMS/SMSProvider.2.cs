/*
 * Wraps the MessageMedia messages client for an Act add-in. It sends single or batched SMS
 * messages carrying JSON metadata about the Act user, database and contact. It also polls for
 * replies, reads that metadata back out of a reply, confirms replies as received and checks
 * credentials. Each operation builds a fresh client through NewMessageMediaMessagesClient, so no
 * client is kept between calls, and async client calls are waited on synchronously through Result.
 * The contactId and replyEmail written when sending are what ExtractMetaData later reads from
 * replies, which lets a reply be tied back to a contact.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using MessageMedia.Messages;
using Newtonsoft.Json;
using MessageMedia.Messages.Controllers;
using MessageMedia.Messages.Exceptions;
using MessageMedia.Messages.Models;
using MessageMedia.Messages.Utilities;
using Act.Framework;
using Act.Framework.Users;
using Act.UI;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace IxviVex.SMS
{
    internal class SMSProvider
    {
        /// <summary>
        /// Passed as the useHmac flag to every client built from the stored settings; the two
        /// validate methods take their own flag instead.
        /// </summary>
        private bool useHmacAuthenication = true;
        // Properties
        public string ProviderName { get; set; }
        public bool SupportsReplies { get; set; } = false;
        /// <summary>
        /// The sending methods page by sendPageSize and do not read this value.
        /// </summary>
        public int? MaxMessagesPerSend { get; set; } = null;
        public string NewAccountURL { get; set; }
        public string TrialAccountURL { get; set; }
        public string SupportUrl = null;

        public SMSProvider(string smsProviderName = "MessageMedia", int? maxMessagesPerSend = null, bool supportsReplies = true, string newAccountUrl = "https://hub.messagemedia.com/register/act", string trialAccountUrl = null)
        {
            MaxMessagesPerSend = maxMessagesPerSend;
            NewAccountURL = newAccountUrl;
            ProviderName = smsProviderName;
            SupportsReplies = supportsReplies;
            TrialAccountURL = trialAccountUrl;
        }

        public void SetCredentials(string username, string password)
        {
        }

        /// <summary>
        /// Page size for SendMessages: a request goes out each time this many messages are queued.
        /// Example: 250 messages are sent as pages of 100, 100 and a final 50.
        /// </summary>
        static private int sendPageSize = 100;

        /// <summary>
        /// Turns a national number with a leading zero into international form; any other number is
        /// returned unchanged. Example: "0412 345" with countryCode 61 loses its first character,
        /// has any further leading zeros trimmed and becomes "+61412 345". Spaces are not removed.
        /// </summary>
        private static string formatPhoneNumber(string rawNumber, int countryCode)
        {
            string formattedNumber;
            if (rawNumber.StartsWith("0") && !rawNumber.StartsWith(string.Format("+{0}", countryCode)))
                formattedNumber = string.Format("+{0}{1}", countryCode, rawNumber.Substring(1).TrimStart(new char[] { '0' }));
            else
                formattedNumber = rawNumber;
            return (formattedNumber);
        }

        /// <summary>
        /// Sends one SMS and returns a GUID in braces ("B") format when the API response lists at
        /// least one message, otherwise null. The GUID is generated locally, not read from the
        /// response. On success errorMessage is "", and on failure it stays null. Failures are
        /// logged or swallowed rather than thrown, and a 400 response wrapped in an
        /// AggregateException is also shown in a message box.
        /// </summary>
        public string SendMessage(string phoneNumber, string messageText, Act.Framework.Contacts.Contact recipient, out string errorMessage)
        {
            
            Guid? messageId;
            MetaData metaData;

            string metadataJson;
            SendMessagesRequest sendMessageRequest;
            MessageMediaMessagesClient client;
            string result;

            messageId = Guid.NewGuid();
            // Metadata travels with the message so that a later reply carries contactId and
            // replyEmail back to ExtractMetaData.
            metaData = new MetaData()
            {
                accountId = PrinoLioDesktop.instance.settings.accountId,
                dbUserId = ((ActApplication)ActApplication.Instance).ActFramework.CurrentUser.ID,
                dbUser = ((ActApplication)ActApplication.Instance).ActFramework.CurrentUser.DisplayName,
                dbName = ((ActApplication)ActApplication.Instance).ActFramework.CurrentDatabase,
                contactId = recipient.ID.ToString("B"),
                contactName = recipient.FullName,
                contactCompany = recipient.Company,
                replyEmail = ((PrinoLioDesktop)PrinoLioDesktop.instance).getMyReplyToEmailAddress()
            };
            // Serialized with default settings, so null fields are written as JSON nulls, unlike
            // SendMessages, which leaves them out.
            metadataJson = JsonConvert.SerializeObject(metaData);
            Logging.WriteLine(metadataJson);


            client = NewMessageMediaMessagesClient(PrinoLioDesktop.instance.settings.key, PrinoLioDesktop.instance.settings.GetSecret(), useHmacAuthenication);

            errorMessage = null;
            result = null;
            // The metadata JSON is parsed back into an object so that Metadata is sent as a nested
            // JSON object rather than as one string.
            sendMessageRequest = new SendMessagesRequest
            {
                Messages = (new List<Message>
            {
                new Message
                {
                    Content = messageText,
                    DeliveryReport = false,
                    DestinationNumber = phoneNumber,
                    Format = FormatEnum.SMS,
                    Metadata = APIHelper.JsonDeserialize<object>(metadataJson)
                }
            })
            };
            try
            {
                // Result blocks until the send completes, and errors from the task arrive wrapped
                // in AggregateException, which is why that catch inspects InnerException.
                var response = client.Messages.SendMessagesAsync(sendMessageRequest).Result;
                Console.WriteLine(response);
                if (response != null &&  response.Messages != null && response.Messages.Count() > 0)
                {
                    errorMessage = "";
                    Logging.WriteLine(string.Format("Act SMS Plugin: MessageMedia response ID {0}", messageId));
                    result = messageId.Value.ToString("B");
                }

            }
            catch (APIException e)
            {
                Logging.WriteLine(e.Message + e.ResponseCode.ToString() + e.HttpContext.ToString());
            }
            catch (AggregateException e)
            {
                if (e.InnerException != null)
                {
                    if (e.InnerException is SendMessages400ResponseException)
                    {
                        Logging.WriteLine("AggregateException Inner Exception: API failed " + ((SendMessages400ResponseException)e.InnerException).ErrorMessage);
                        MessageBox.Show("AggregateException Inner Exception: API failed " + ((SendMessages400ResponseException)e.InnerException).ErrorMessage);
                    }
                }
            }
            catch (Exception)
            {
            }
            // Null here means the send threw or the response listed no messages.
            return result;
        }

        /// <summary>
        /// Sends a list of sms records in pages of sendPageSize over one client and returns the
        /// message models the API echoes back, with totalSent counting them. Unlike SendMessage,
        /// accountId is not set, and the reply email comes from settings.emailAddress.
        /// </summary>
        public List<MessageMedia.Messages.Models.Message> SendMessages(List<sms> messages, out int totalSent)
        {
            List<MessageMedia.Messages.Models.Message> sentMessages = new List<MessageMedia.Messages.Models.Message>();

            MessageMediaMessagesClient client = NewMessageMediaMessagesClient(PrinoLioDesktop.instance.settings.key, PrinoLioDesktop.instance.settings.GetSecret(), useHmacAuthenication);

            SendMessagesRequest sendMessageRequest = new SendMessagesRequest
            {
                Messages = new List<Message>()
            };
            int totalMessages = messages.Count;
            totalSent = 0;
            foreach (sms message in messages)
            {
                MetaData metaData;

                string metadataJson;
                metaData = new MetaData()
                {
                    dbUserId = ((ActApplication)ActApplication.Instance).ActFramework.CurrentUser.ID,
                    dbName = ((ActApplication)ActApplication.Instance).ActFramework.CurrentDatabase,
                    dbUser = ((ActApplication)ActApplication.Instance).ActFramework.CurrentUser.DisplayName,
                    contactId = message.contactId,
                    contactName = message.contactName,
                    contactCompany = message.contactCompany,
                    replyEmail = PrinoLioDesktop.instance.settings.emailAddress
                };
                // NullValueHandling.Ignore drops unset fields, such as accountId, from the JSON
                // entirely.
                metadataJson = JsonConvert.SerializeObject(metaData, Formatting.None, new JsonSerializerSettings
                {
                    NullValueHandling = NullValueHandling.Ignore
                });

                Logging.WriteLine(metadataJson);

                sendMessageRequest.Messages.Add(new Message
                {
                    Content = message.message,
                    DeliveryReport = false,
                    DestinationNumber = message.phoneNumber,
                    Format = FormatEnum.SMS,
                    Metadata = APIHelper.JsonDeserialize<object>(metadataJson)
                });
                // Sends a full page. The request is replaced with an empty one only after a
                // successful send, so the next page starts from zero. Example: on the 100th
                // message the page is sent and the count goes back to 0.
                if (sendMessageRequest.Messages.Count == sendPageSize)
                {
                    try
                    {
                        var response = client.Messages.SendMessages(sendMessageRequest);
                        totalSent = totalSent + response.Messages.Count();
                        sentMessages.AddRange(response.Messages);
                        sendMessageRequest = new SendMessagesRequest
                        {
                            Messages = new List<Message>()
                        };
                    }
                    catch (SendMessages400ResponseException e)
                    {
                        Logging.WriteLine("API failed " + e.ErrorMessage);
                        // A 400 response stops the whole batch. Pages that were already sent are
                        // returned with totalSent; with none sent, the method throws.
                        if (sentMessages.Count > 0) return sentMessages;
                        throw new System.Exception(e.ErrorMessage);
                    }
                }
            }
            // Sends the remaining partial page, if any. With an empty input list no call is made,
            // and an empty list is returned with totalSent 0.
            try
            {
                if (sendMessageRequest.Messages.Count > 0)
                {
                    var response = client.Messages.SendMessages(sendMessageRequest);
                    totalSent = totalSent + response.Messages.Count();
                    sentMessages.AddRange(response.Messages);
                }
                Logging.WriteLine(string.Format("Act SMS Plugin: MessageMedia response returned {0} message IDs", sentMessages.Count()));
                return sentMessages;
            }
            catch (SendMessages400ResponseException e)
            {
                Logging.WriteLine("API failed " + e.ErrorMessage);
                // Same rule as for full pages: results from pages that were already sent are kept
                // when this last page is rejected.
                if (sentMessages.Count > 0) return sentMessages;
                throw new System.Exception(e.ErrorMessage);
            }
        }

        /// <summary>
        /// Reads back the contactId and replyEmail keys that the send methods put into message
        /// metadata. When Metadata is not a JObject, including when it is null, both outputs are
        /// empty strings. A missing key gives null for that output.
        /// </summary>
        public void ExtractMetaData(MessageMedia.Messages.Models.Reply r, out string contactId, out string replyEmail)
        {
            JObject metaData = r.Metadata as JObject;
            if (metaData != null)
            {
                contactId = (string)metaData["contactId"];
                replyEmail = (string)metaData["replyEmail"];
            }
            else
            {
                contactId = replyEmail = "";
            }
        }

        /// <summary>
        /// Polls for replies with the stored credentials, blocking on the async call. Returns an
        /// empty list rather than null when the response is null or has no replies. Replies are not
        /// marked as received here; ConfirmReply does that one reply at a time.
        /// </summary>
        public List<MessageMedia.Messages.Models.Reply> CheckForReplies()
        {
            MessageMediaMessagesClient client;

            Logging.WriteLine("Checking for replies using key " + PrinoLioDesktop.instance.settings.key);
            client = NewMessageMediaMessagesClient(PrinoLioDesktop.instance.settings.key, PrinoLioDesktop.instance.settings.GetSecret(), useHmacAuthenication);
            var response = client.Replies.CheckRepliesAsync().Result;
            if (response != null && response.Replies.Count() > 0) 
                return response.Replies;
            else
                return new List<MessageMedia.Messages.Models.Reply>();
            
        }

        // SMS Provider methods
        public bool validateAccount(string key, string secret, bool useHmac)
        {
            try
            {
                // The static Configuration auth fields are cleared before the test client is
                // built, so values left by an earlier client do not carry into this check.
                Configuration.BasicAuthUserName = "";
                Configuration.BasicAuthPassword = "";
                Configuration.HmacAuthUserName = "";
                Configuration.HmacAuthPassword = "";

                MessageMediaMessagesClient newClient = NewMessageMediaMessagesClient(key, secret, useHmac);
                // Any call that completes counts as valid credentials, with fetching delivery
                // reports used as the probe. Every exception, including a 400 response, yields
                // false.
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

        // SMS Provider methods
        public bool validateBasicAccount(string key, string secret)
        {
            try
            {
                // Only the HMAC fields are cleared here, unlike validateAccount, which also clears
                // the basic auth fields.
                Configuration.HmacAuthUserName = "";
                Configuration.HmacAuthPassword = "";

                // Basic authentication is forced here, regardless of the instance setting.
                MessageMediaMessagesClient newClient = NewMessageMediaMessagesClient(key, secret, false);
                newClient.DeliveryReports.CheckDeliveryReports();
                return true;
            }
            catch (SendMessages400ResponseException)
            {
                string userName = Configuration.BasicAuthUserName;
                string password = Configuration.BasicAuthPassword;
                return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Marks one reply as received, sending its ReplyId in braces ("B") format and waiting on
        /// the async call. Every failure is swallowed, including a reply whose ReplyId has no value
        /// or a null reply.
        /// </summary>
        public void ConfirmReply(MessageMedia.Messages.Models.Reply r)
        {
            try
            {
                MessageMediaMessagesClient client;
                client = NewMessageMediaMessagesClient(PrinoLioDesktop.instance.settings.key, PrinoLioDesktop.instance.settings.GetSecret(), useHmacAuthenication);

                var confirmResult = client.Replies.ConfirmRepliesAsReceivedAsync(new ConfirmRepliesAsReceivedRequest
                {
                    ReplyIds = new List<string>() { r.ReplyId.Value.ToString("B") }
                });
                var response = confirmResult.Result;
            }
            catch
            {
            }

        }

        /// <summary>
        /// Factory used by every method here. It clears the password fields of the static
        /// MessageMedia Configuration, then builds a client from the given key, secret and HMAC
        /// flag.
        /// </summary>
        private MessageMediaMessagesClient NewMessageMediaMessagesClient(string key, string secret, bool useHmac)
        {
            MessageMediaMessagesClient client = null;
            MessageMedia.Messages.Configuration.BasicAuthPassword = MessageMedia.Messages.Configuration.BasicAuthPassword = "";
            MessageMedia.Messages.Configuration.HmacAuthPassword = MessageMedia.Messages.Configuration.HmacAuthPassword = "";
            client = new MessageMediaMessagesClient(key, secret, useHmac);
            return (client);
        }
    }
}
