/*
 * Records SMS activity as history entries on contacts: outgoing sends, alerts and errors through
 * recordHistory, and incoming replies through recordReplyHistory. Each path picks a history type
 * from the type fields, builds regarding and details text, adds the entry, and then stamps the
 * contact with a last-sent or last-received time. Reply recording finds the contact from the reply
 * metadata's contact id and picks a user from the same metadata. It then finds the contact's
 * latest sent or alert history and checks whether the reply text is the configured opt-out value.
 * Send failures are rethrown with inner exception text, while reply failures are logged and
 * returned as an error message.
 */
using System;
using Act.Framework;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using Act.Framework.Users;
using Act.Trace;
using MessageMedia.Messages.Models;
using Newtonsoft.Json;
using PrinoLio.Interfaces.IntegrationTypes;
using System.ComponentModel;

namespace IxviVex.SMS
{
    internal partial class PrinoLioDesktop
    {
        /// <summary>
        /// Maps an action to one of the four history type fields. Any other ActionType gives null,
        /// and recordHistory passes that straight to Histories.Add as the type.
        /// </summary>
        private HistoryType getHistoryType(ActionType action)
        {
            switch (action)
            {
                case ActionType.Send:
                    return sentHistoryType;
                case ActionType.Reply:
                    return replyHitoryType;
                case ActionType.Alert:
                    return alertHistoryType;
                case ActionType.Error:
                    return errorHistoryType;
            }
            return null;
        }

        /// <summary>
        /// Builds the regarding text from the phone number and the optional alert id. Only
        /// phoneNumber, sendToUser and alertID affect the result. For example, sendToUser false,
        /// phone "0400" and alert "A1" give "From: 0400", a newline, then "Regarding: A1".
        /// </summary>
        private string formatHistoryRegarding(string replyEmail, string phoneNumber, string messageID, bool sendToUser, string alertID)
        {
            string r;

            // A null or empty alert id leaves the result as the single "From:" line.
            bool haveAlert = !string.IsNullOrEmpty(alertID);

            // When sendToUser is true, the From line carries MobileNoPrefix in front of the
            // number.
            string a = sendToUser ? MobileNoPrefix : "";

            r = $"From: {a}{phoneNumber}";

            if (haveAlert)
                r += $"{Environment.NewLine}Regarding: {alertID}";

            return r;
        }

        /// <summary>
        /// Wraps the message under a "Message Body:" heading, then adds a blank line and the alert
        /// template with every backtick removed. For example, "Hi" with template "`A`" gives
        /// "Message Body:", "Hi", an empty line, then "A" and a trailing newline.
        /// </summary>
        private string formatHistoryDetails(string messageText, string activityTemplateString)
        {
            int version;

            if ((version = al.Plugin.Major) < 22)
                return
                    $"Message Body:{Environment.NewLine}" +
                    $"{messageText}{Environment.NewLine}" +
                    $"{Environment.NewLine}" +
                    $"{activityTemplateString.Replace("`", "")}{Environment.NewLine}";
            else
                return
                    $"Message Body:{Environment.NewLine}" +
                    $"{messageText}" +
                    $"{Environment.NewLine}{Environment.NewLine}" +
                    $"{activityTemplateString.Replace("`", "")}{Environment.NewLine}";
        }

        /// <summary>
        /// Adds one uncompleted history entry for the recipient, dated now, and records the send
        /// time on the contact. Any failure is rethrown as a new Exception that wraps the original.
        /// </summary>
        public void recordHistory(
            Contact recipient,
            Contact sender,
            string phoneNumber,
            string messageText,
            string messageID,
            string replyEmail,
            ActionType actionType,
            string alertIDString = null,
            string alertIDStringAbbr = null,
            User sendingUser = null,
            bool sendToUser = false
            )
        {
            // The regarding line uses the abbreviated alert id, while the details use the full
            // alertIDString.
            string regarding = formatHistoryRegarding(replyEmail, phoneNumber, messageID, sendToUser, alertIDStringAbbr);

            string details;

            // With no full alert id, the details are the raw message text, without the "Message
            // Body:" heading.
            if (string.IsNullOrEmpty(alertIDString))
            {
                details = messageText;
            }
            else
            {
                details = formatHistoryDetails(messageText, alertIDString);
            }

            // Defaults to the framework's current user, and the same user becomes both the
            // originating and the regarding user of the entry.
            if (sendingUser == null)
                sendingUser = al.actfwk.CurrentUser;

            try
            {
                al.Histories.Add(
                    actfwk: al.actfwk,
                    contact: recipient,
                    activity: System.Guid.Empty,
                    type: getHistoryType(actionType),
                    completed: false,
                    date: System.DateTime.Now,
                    time: DateTime.Now,
                    regarding: regarding,
                    details: details,
                    linkedItem: null,
                    originatingUserID: sendingUser.ID,
                    regardingUserID: sendingUser.ID
                    );
                // Runs only after Add returns, so a failed add leaves the last-sent time
                // unchanged.
                SetLastSent(recipient, DateTime.Now);
            }
            catch (Exception ex)
            {
                // Interpolating the inner-inner exception embeds its ToString text, and it is
                // empty when that exception is null.
                string innerExMessage = (ex.InnerException != null ? $"{Environment.NewLine}Inner exception:{Environment.NewLine}{ex.InnerException.Message}{ex.InnerException.InnerException}" : "");

                throw new Exception($"Exception in recordHistory: {ex.Message}{Environment.NewLine}{innerExMessage}", ex);
            }
        }

        /// <summary>
        /// Returns true when the reply matches the configured opt-out value (current-culture,
        /// case-insensitive) and the contact's flag field was set. Returns null when the field name
        /// is not valid or any step throws. Returns false for an empty or non-matching reply.
        /// </summary>
        private bool? DidContactOptOut(Contact replierContact, string replyMessage)
        {
            try
            {
                if (!string.IsNullOrEmpty(replyMessage))
                {
                    if (replyMessage.Equals(applicationSettings.OptOutValue, StringComparison.CurrentCultureIgnoreCase))
                    {
                        ContactFieldDescriptor fieldDescriptor = al.Contacts.GetContactFieldDescriptor(applicationSettings.OptOutContactFieldName);

                        if (fieldDescriptor == null)
                        {
                            Logging.WriteLine("Opt out not performed as the custom field name was not valid");
                            return null;
                        }

                        if (fieldDescriptor != null)
                        {
                            // The field is set to true on the contact and then persisted by
                            // Update. If Update throws, the catch returns null, even though the
                            // field was already set in memory.
                            al.Contacts.setField(replierContact, fieldDescriptor, true);
                            replierContact.Update();
                            return true;
                        }
                    }
                }
            }
            catch
            {
                Logging.WriteLine($"Opt out not performed as there was an error during opt out process.");
                return null;
            }

            return false;
        }

        /// <summary>
        /// Resolves the user in this order: by dbUserId; if that finds no user, by the dbUser name;
        /// with no id, by a non-blank dbUser; otherwise the current framework user. The result can
        /// still be null when a lookup finds nobody.
        /// </summary>
        private User GetActUser(MetaData md)
        {
            User user;
            if (md != null && md.dbUserId.HasValue)
            {
                user = al.Users.getUser(md.dbUserId.Value);

                if (user == null)
                {
                    string userName = md.dbUser;
                    // dbUser is passed as both arguments of the name lookup.
                    user = al.Users.getUser(md.dbUser, userName);
                }
            }
            else
            {
                if (md != null && !string.IsNullOrWhiteSpace(md.dbUser))
                {
                    string userName = md.dbUser;
                    user = al.Users.getUser(md.dbUser, userName);
                }
                else
                    user = al.actfwk.CurrentUser;
            }

            return user;
        }
        /// <summary>
        /// Returns true once the contact resolves, even if adding the history failed, in which case
        /// errorMessage reports the failure. Returns false when the metadata is missing, the
        /// contactId is blank or not a GUID, the contact is not found, or anything outside the
        /// inner try throws. In that last case errorMessage may stay null.
        /// </summary>
        public bool recordReplyHistory(Reply reply, DateTime localisedReceivedTime, MetaData replyMetaData, out Contact replierContact, out History originatingMessage, out string errorMessage)
        {
            // All out values are cleared first so that every false return leaves them in a known
            // state.
            errorMessage = null;
            originatingMessage = null;
            replierContact = null;
            try
            {
                if (replyMetaData != null && !string.IsNullOrWhiteSpace(replyMetaData.contactId))
                {
                    Guid g;

                    if (Guid.TryParse(replyMetaData.contactId, out g))
                    {
                        replierContact = al.Contacts.GetContactBy_Id(g);

                        if (replierContact != null)
                        {
                            User replyUser = GetActUser(replyMetaData);

                            // The lookup runs before the reply entry is added, so it finds the
                            // latest sent or alert entry that already exists.
                            originatingMessage = getSentHistory(replierContact, replyUser);

                            string replyDetail = reply.Content;
                            string replyRegarding = $"Reply sent from user-set mobile. SenderPhone: {reply.SourceNumber}";

                            History replyHistory = null;
                            try
                            {
                                // A reply whose user cannot be resolved is still recorded, but
                                // against the framework's current user.
                                if (replyUser == null)
                                {
                                    Logging.WriteLine($"Reply from Mobile No: {replyMetaData.dbUser}, Id: {replyMetaData.dbUserId} was not recorded against a user in activity history.");
                                    replyUser = al.actfwk.CurrentUser;
                                }

                                // Loads the reply type from settings on first use and caches it in
                                // the field, which getHistoryType also reads for Reply actions.
                                if (replyHitoryType == null)
                                    replyHitoryType = al.Histories.GetHistoryType(applicationSettings.ReplyHistoryType);

                                // The entry is dated with the localised received time, not now.
                                // The originating user is the framework user, and the regarding
                                // user is the replier's user. Add creates and stores it.
                                replyHistory = al.Histories.Add(
                                    al.actfwk,
                                    replierContact,
                                    Guid.Empty,
                                    replyHitoryType,
                                    false,
                                    localisedReceivedTime,
                                    localisedReceivedTime,
                                    replyRegarding,
                                    reply.Content,
                                    null,
                                    al.actfwk.CurrentUser.ID,
                                    replyUser.ID
                                    );

                            }
                            catch (Exception e)
                            {
                                if (reply == null)
                                    Logging.WriteLine($"Reply was received but was not recorded to activity history. Here's more. {Logging.InnerExceptionMessage(e)}");
                                if (replyUser == null)
                                    Logging.WriteLine($"Reply was not recorded against a user in activity history. Here's more: {Logging.InnerExceptionMessage(e)}");
                                if (replyHitoryType == null)
                                {
                                    Logging.WriteLine($"No reply history type specified in app config settings. Reply not recorded. Here's more: {Logging.InnerExceptionMessage(e)}");
                                }

                                // This message can be overwritten below by an opt-out outcome that
                                // is true or null.
                                errorMessage = "Error while recording reply in activity history.";

                                if (replierContact != null)
                                    Logging.WriteLine($"Reply from contact {replierContact.FullName} ({replierContact.Company}) was not recorded. Here's more: {Logging.InnerExceptionMessage(e)}");
                                else
                                    Logging.WriteLine($"Reply from unknown contact was not recorded. Here's more: {Logging.InnerExceptionMessage(e)}");
                            }

                            // The opt-out check runs whether or not the history add succeeded.
                            bool? optOut = DidContactOptOut(replierContact, reply.Content);
                            if (optOut == true)
                            {
                                Logging.WriteLine("Contact has been opted out and will not receive further SMS messages");
                                errorMessage = "Contact sent opt out message. Contact has been opted out";
                            }
                            else if (optOut == null)
                            {
                                // A null result means the opt-out text matched but flagging
                                // failed. In trial mode that failure is reported as a licensing
                                // message instead.
                                if (settings.inTrial == true)
                                    errorMessage = "**** PrinoLio in TRIAL mode. Contact does not know it's in the TRIAL - Contact needs to make sure they are included in license";
                                else errorMessage = "Contact sent opt out message but opt out did not occur!!! Contact may not have opted out. Check if PrinoLio is correctly setup to opt out Contacts";
                            }

                            // Uses the reply's received time rather than now, matching the date on
                            // the history entry.
                            SetLastReceived(replierContact, localisedReceivedTime);
                            return true;
                        }
                        else
                            errorMessage = "Contact could not be resolved.";
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// The contact's histories, sorted newest created first and filtered to the sent and alert
        /// types, so item 0 is its most recent one. Returns null for a null contact or an empty list.
        /// </summary>
        private History getSentHistory(Contact contact, User originatorUser)
        {
            if (contact != null)
            {
                // Dereferencing sentHistoryType.ID and alertHistoryType.ID throws if either field
                // is null. In recordReplyHistory that exception reaches the outer catch and
                // returns false.
                HistoryList historyList = al.actfwk.Histories.GetHistories(
                    new HistorySortCriteria[] {
                        new HistorySortCriteria(HistoryFieldDescriptor.DateCreated,
                        ListSortDirection.Descending)
                    },
                    contact,
                    new IFilterCriteria[] {
                        new InFilterCriteria(HistoryFieldDescriptor.HistoryTypeID,
                        new int[] { sentHistoryType.ID, alertHistoryType.ID })
                    }
                    );

                if (historyList != null && historyList.Count > 0)
                {
                    return historyList[0];
                }
                else
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }
    }
}
