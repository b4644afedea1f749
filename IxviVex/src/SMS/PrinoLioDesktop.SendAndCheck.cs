/*
 * Sends SMS messages to Act contacts through smsProvider, records each accepted send in the
 * contact's history with recordHistory and SetLastSent, and runs SMS reply checks on a
 * BackgroundWorker. The list-of-contacts SendSMS merges the template for each contact and hands
 * the result to the single-recipient overload. The batch overload sends pre-built sms items in one
 * provider call and sorts the returned messages into success and failure contact lists, using the
 * contactId in each message's metadata. CheckForReplies checks trial mode and credentials, pauses
 * automatic checking, optionally shows a marquee progress form and starts the worker;
 * BgwReplies_RunWorkerCompleted closes that form, reports the outcome and decides whether
 * automatic checking resumes. Shared state includes settings, prgReplies, bgwReplies, al,
 * mailMerge and smsProvider.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Windows.Forms;
using MessageMedia.Messages.Models;
using Newtonsoft.Json;
using Act.Framework;
using Act.Shared.Collections;
using Act.Framework.Activities;
using Act.Framework.Contacts;
using Act.Shared.Windows.Forms;
using Act.Shared;
using System.ComponentModel;
using Act.Framework.Histories;
using Act.Framework.Phones;
using Act.UI;
using Microsoft.VisualBasic;
using MessageBox = System.Windows.MessageBox;
using DevComponents.DotNetBar;
using IxviVex.SMS;
using Act.Framework.MutableEntities;
namespace IxviVex.SMS
{
    partial class PrinoLioDesktop
    {
        /// <summary>
        /// Formats email reply name based on contact name and company
        /// </summary>
        /// <param name="_Contact">Contact record</param>
        /// <returns>Formatted email reply name</returns>
        private string formatEmailReplyName(Contact _Contact)
        {
            // Uses the most complete label available: both values give "FullName (Company)", one
            // value gives that value alone, neither gives "". Only the exact empty string counts
            // as missing, so a whitespace-only name still counts as present.
            string FormattedName;
            if (_Contact.FullName != "" && _Contact.Company != "")
                FormattedName = _Contact.FullName + " (" + _Contact.Company + ")";
            else
                if (_Contact.FullName != "")
                FormattedName = _Contact.FullName;
            else
                if (_Contact.Company != "")
                FormattedName = _Contact.Company;
            else
                FormattedName = "";

            return FormattedName;
        }
        /// <summary>
        /// Extracts the original sender reply address from a formatted email regarding code
        /// </summary>
        /// <param name="regarding">Regarding string</param>
        /// <returns></returns>
        private string extractReplyEmailAddressFromRegarding(string regarding)
        {
            // Stays empty when the marker is absent or nothing follows it, so callers get ""
            // rather than null.
            string retVal = string.Empty;
            int startPos, endPos;
            string tmp;

            // Find the marker position and extract the email address after it
            startPos = regarding.IndexOf("sms|");
            if (startPos != -1 && startPos + 4 < regarding.Length)
            {
                tmp = regarding.Substring(startPos + 4);
                // Remove all trialing text from email address
                endPos = tmp.IndexOf(';');
                if (endPos > -1)
                    tmp = tmp.Substring(0, endPos);
                retVal = tmp;
            }

            return retVal;
        }
        /// <summary>
        /// Returns the credits required to sent a message containing messageText
        /// </summary>
        /// <param name="messageText"></param>
        /// <returns></returns>
        public static double GetCreditsRequired(string messageText)
        {
            // Encoding.ASCII replaces every non-ASCII character with '?', so the round-tripped
            // string differs from the input exactly when the text holds a non-ASCII character.
            var b = System.Text.Encoding.ASCII.GetBytes(messageText);
            string s = System.Text.Encoding.ASCII.GetString(b);

            bool isUnicode = (messageText != s);
            // The length is taken from the ASCII round-tripped string, not from messageText.
            int charCount = s.Length;
            int creditsRequired;
            double maxChars;

            // A plain single-part message allows 160 characters. Longer text is split into parts
            // of 153 (plain) or 67 (non-ASCII) characters, while non-ASCII text of up to 70
            // characters stays in one part. Examples: 161 plain characters give ceil(161/153) = 2,
            // 307 give 3, and 71 non-ASCII characters give ceil(71/67) = 2.
            if (!isUnicode && charCount <= 160)
                creditsRequired = 1;
            else
            {
                if (!isUnicode)
                    maxChars = 153;
                else
                {
                    if (charCount <= 70)
                        maxChars = 70;
                    else
                        maxChars = 67;
                }

                // maxChars is a double, so this is true division before rounding up. An empty
                // string gives 1 through the first branch.
                double tmp = charCount / maxChars;
                creditsRequired = (int)Math.Ceiling(tmp);
            }

            // The int count is widened to double, so the result is always a whole number.
            return creditsRequired;
        }

        /// <summary>
        /// Send SMS message to each recipient
        /// </summary>
        /// <param name="recipients">Contact recipient(s)</param>
        /// <param name="phoneNumberFieldName">Phone number field name</param>
        /// <param name="messageTemplate">SMS message with potential merge codes</param>
        /// <returns>True if all messages were sent, otherwise false</returns>
        public bool? SendSMS(Act.Framework.Contacts.ContactList recipients, string phoneNumberFieldName, string messageTemplate)
        {
            bool anyFailedToSend = false;

            foreach (Contact contact in recipients)
            {
                // Contacts whose formatted number comes back empty are skipped without counting as
                // failures, so a list where every contact is skipped returns true.
                PhoneNumber _phone = al.Contacts.getField_Phone(contact, phoneNumberFieldName);
                string sPhone = FormatPhoneNumber(_phone);
                if (!string.IsNullOrEmpty(sPhone))
                {
                    // Merge codes are resolved against each contact separately before sending.
                    string msgAfterMerge = mailMerge.MergeText(messageTemplate, contact, null, null, null, null, null, null, null, null);
                    bool? res = SendSMS(contact, sPhone, msgAfterMerge);
                    // A null result is treated as a failure by GetValueOrDefault.
                    if (!res.GetValueOrDefault()) anyFailedToSend = true;
                }
            }

            // Although the return type is bool?, this overload returns only true or false.
            return !anyFailedToSend;
        }
        /// <summary>
        /// Send multiple SMS messages in as few batches as possible
        /// </summary>
        /// <param name="newMessages">List of sms to send</param>
        /// <param name="failedToSendTo">contacts that messages failed to send to</param>
        /// <returns></returns>
        public ContactList SendSMS(List<sms> newMessages, out ContactList failedToSendTo)
        {
            // Remains null when nothing failed, so callers must check both the return value and
            // this list for null.
            failedToSendTo = null;
            List<Guid> failedSendToLst = new List<Guid>();
            List<Guid> successSendToLst = new List<Guid>();

            try
            {
                int batchId;
                List<MessageMedia.Messages.Models.Message> sentMessages = smsProvider.SendMessages(newMessages, out batchId);

                StringBuilder sb = new StringBuilder();

                if (sentMessages !=null && sentMessages.Count > 0)
                {
                    foreach (var message in sentMessages)
                    {
                        try
                        {
                            // A message with no metadata or no contactId, or whose contact lookup
                            // returns null, goes into neither list and adds no error line.
                            MetaData metaData = ExtractMetaData(message);

                            if (metaData != null && !string.IsNullOrWhiteSpace(metaData.contactId))
                            {
                                Contact contact = al.Contacts.GetContactBy_Id(metaData.contactId);

                                if (contact != null)
                                {
                                    try
                                    {
                                        // These five statuses count as accepted by the provider;
                                        // any other status puts the contact into the failure list
                                        // without an error line.
                                        if (message.Status == StatusEnum.QUEUED || message.Status == StatusEnum.SUBMITTED || message.Status == StatusEnum.DELIVERED || message.Status == StatusEnum.PROCESSED || message.Status == StatusEnum.SCHEDULED)
                                        {
                                            // The provider's message id is stored as text, or ""
                                            // when the message has none.
                                            recordHistory(contact, al.actfwk.CurrentUser.Contact, message.DestinationNumber, message.Content, message.MessageId.HasValue ? message.MessageId.Value.ToString() : message.MessageId.HasValue ? message.MessageId.Value.ToString() : "", getMyReplyToEmailAddress(), ActionType.Send);
                                            SetLastSent(contact, DateTime.Now);
                                            // The contact is added to the success list only after
                                            // both history and last-sent updates complete.
                                            successSendToLst.Add(contact.ID);
                                        }
                                        else
                                        {
                                            failedSendToLst.Add(contact.ID);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // An exception while recording history or setting
                                        // last-sent moves the contact to the failure list and adds
                                        // a line naming it to the summary.
                                        sb.AppendLine(contact.FullName + " (Company: " + contact.Company + ", Mobile: " + message.DestinationNumber + ") - " + Logging.InnerExceptionMessage(ex));
                                        failedSendToLst.Add(contact.ID);
                                    }
                                }
                            }
                        }
                        catch (Exception exOut)
                        {
                            // Covers failures in metadata extraction or contact lookup, where no
                            // contact is known, so only the destination number is reported.
                            sb.AppendLine(message.DestinationNumber + " - " + Logging.InnerExceptionMessage(exOut));
                        }
                    }
                }

                if (sb.Length > 0)
                {
                    // All per-message errors are shown together in one box after the loop, not one
                    // box per message.
                    MessageBox.Show(string.Format("Unable to record history for the following contacts:{0}", sb));
                }

                if (failedSendToLst.Count > 0)
                {
                    failedToSendTo = al.actfwk.Contacts.GetContactsByID(null, failedSendToLst.ToArray());
                }

                // Returns null when no contact succeeded, including when the provider returned no
                // messages.
                if(successSendToLst.Count > 0)
                    return al.actfwk.Contacts.GetContactsByID(null, successSendToLst.ToArray());

                return null;

            }
            catch (Exception ex)
            {
                // Any exception from the provider call or list building ends the batch here with
                // null. failedToSendTo keeps whatever was set before the throw.
                MessageBox.Show("Error in Send SMS: " + Logging.InnerExceptionMessage(ex));
                return null;
            }
        }
        /// <summary>
        /// Send SMS message
        /// </summary>
        /// <param name="recipient">Contact recipient</param>
        /// <param name="phoneNumber">Phone number</param>
        /// <param name="messageText">SMS message</param>
        /// <returns>True if successful, otherwise false</returns>
        public bool? SendSMS(Act.Framework.Contacts.Contact recipient, string phoneNumber, string messageText)
        {
            // The merged text is what goes into history; the provider call below receives
            // messageText as passed in. The list overload passes text that is already merged.
            string MergedWithContactMessageText = mailMerge.MergeText(messageText, recipient, null, null, null, null, null, null, null, null);

            string message_id = smsProvider.SendMessage(phoneNumber, messageText, recipient, out string errorMsg);
            // Success is judged only by a non-blank message id from the provider; history and
            // last-sent are updated only then.
            if (!string.IsNullOrWhiteSpace(message_id))
            {
                recordHistory(recipient, al.actfwk.CurrentUser.Contact, phoneNumber, MergedWithContactMessageText, message_id, getMyReplyToEmailAddress(), ActionType.Send);
                SetLastSent(recipient, DateTime.Now);
                return true;
            }

            return false;
        }
        /// <summary>
        /// Run sms reply detection in the background
        /// </summary>
        public void CheckForReplies(bool processQueues = true, bool displayMessages = false)
        {
            // Trial mode stops the check before any credential test or state change.
            if (settings.inTrial == true)
            {
                Logging.WriteLine("Check for replies is not available in trial mode.");
                MessageBox.Show("Checking for SMS replies is not available in trial mode.", "Cannot Check For SMS Replies", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);
                return;
            }

            // Check that there are credentials
            if (string.IsNullOrEmpty(settings.key) || string.IsNullOrEmpty(settings.GetSecret()))
            {
                Logging.WriteLine("SMS Provider credentials have not been set up.");
                MessageBox.Show("SMS Provider credentials have not been set up.", "Cannot Check For SMS Replies", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk);
                return;
            }

            // Automatic checking is paused before the run; BgwReplies_RunWorkerCompleted is where
            // it may be turned back on, depending on the result and settings.AutoCheck4Replies.
            disableAutoCheck4Replies();

            // Show the progress window (with replies progress marquee)
            if (displayMessages)
            {
                // prgReplies is assigned only here, so a run with displayMessages false leaves the
                // field as it was. The completion handler tests this field for null when deciding
                // whether to show errors.
                prgReplies = new ProgressForm("Retrieving sms replies", "", 1);
                prgReplies.progressbar.Style = ProgressBarStyle.Marquee;
                prgReplies.Show();
                prgReplies.Refresh();
            }

            Logging.WriteLine("Background Check for replies running..");

            // Each call creates a new worker and attaches the two handlers to it.
            bgwReplies = new BackgroundWorker();

            bgwReplies.DoWork += new DoWorkEventHandler(BgwReplies_DoWork);
            bgwReplies.RunWorkerCompleted += new RunWorkerCompletedEventHandler(BgwReplies_RunWorkerCompleted);

            // displayMessages reaches BgwReplies_DoWork as e.Argument. When started from the UI
            // thread, the completed handler runs back on that thread.
            bgwReplies.RunWorkerAsync(displayMessages);
        }

        private void BgwReplies_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            string Msg;
            bool fShowProgress;

            if (prgReplies != null)
            {
                try
                {
                    // Errors while closing, for example on a form already closed, are ignored so
                    // the result is still handled.
                    prgReplies.Close();
                }
                catch
                { }
            }

            // A worker that threw hands its error here; reading e.Result then would throw.
            if (e.Error != null)
                Msg = e.Error.Message;
            else if (e.Result != null)
                Msg = e.Result as string;
            else
                Msg = "";

            // The current view's display name serves as the dialog title, and comparing it with "
            // - Email" chooses which kind of dialog is used below.
            string title = ((Act.UI.ActApplication.Instance.CurrentView).InterfaceDisplayName());

            // Msg is null when the worker's result was not a string. That case and a "Messages in
            // queue" result both count as a normal finish and re-enable automatic checking when it
            // is configured.
            if (Msg == null || (!string.IsNullOrWhiteSpace(Msg) && Msg.StartsWith("Messages in queue")))
            {
                fShowProgress = true;
                if (settings.AutoCheck4Replies == true)
                    enableAutoCheck4Replies(settings.AutoCheck4RepliesWaitMinutes);
            }
            else
            {
                // Check for any returned errors
                if (prgReplies != null && Msg != "" && !Msg.Contains("No Replies"))
                {
                    if (title!=" - Email")
                    {
                        MessageBoxes.IxviVex.ActPrompterNoCancel md = new MessageBoxes.IxviVex.ActPrompterNoCancel(Msg, title);
                        md.ShowDialog();

                        // Returning here skips every re-enable step below, so automatic checking
                        // stays paused after the prompter is dismissed.
                        return;
                    }
                    else
                    {
                         System.Windows.Forms.MessageBox.Show(Msg, title);
                         if (settings.AutoCheck4Replies == true)
                            enableAutoCheck4Replies(settings.AutoCheck4RepliesWaitMinutes);
                    }
                    // Marks that an error was shown, which lets the auto-check branch below turn
                    // checking back on.
                    fShowProgress = true;
                }
                else
                    fShowProgress = false;

                if (settings.AutoCheck4Replies == true)
                {
                    if (fShowProgress == true)
                        enableAutoCheck4Replies(settings.AutoCheck4RepliesWaitMinutes);
                    // With automatic checking configured, the message is cleared and no further
                    // prompt is shown.
                    Msg = string.Empty;
                }
                else
                {
                    // The original text is embedded, so the "No Replies" test below still sees it;
                    // the wrapped text is never empty.
                    Msg = "There were errors when replies were checked for" +
                        System.Environment.NewLine + Msg + System.Environment.NewLine +
                        "Auto check for replies is being disabled. Would you still like to check for " +
                        "replies now?";
                    if (prgReplies != null && Msg != "" && !Msg.Contains("No Replies"))
                    {
                        if (title == " - Email")
                        {
                            // Only in the Email view is a Yes/No prompt offered; answering No
                            // pauses automatic checking again.
                            if (System.Windows.Forms.MessageBox.Show(Msg, "Error retrieving sms replies", System.Windows.Forms.MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.Yes)
                            {
                                if (settings.AutoCheck4Replies == true)
                                    enableAutoCheck4Replies(settings.AutoCheck4RepliesWaitMinutes);
                            }
                            else
                                disableAutoCheck4Replies();
                        }
                    }
                    else
                    {
                        if (settings.AutoCheck4Replies == true)
                            enableAutoCheck4Replies(settings.AutoCheck4RepliesWaitMinutes);
                    }
                }
            }
        }
    }
}
