/*
 * Handles SMS replies and the timed reply check on the desktop side: a reply's JSON metadata is
 * read into a MetaData object, and its replyEmail address is where ForwardReply sends the reply
 * text as an e-mail, together with the original history memo and the replier's name.
 * enableAutoCheck4Replies arms a one-shot timer, and its Elapsed handler runs CheckForReplies and
 * then re-arms the timer, so checks never overlap. disableAutoCheck4Replies stops that cycle. Two
 * static helpers map a region code to sign-up, terms and privacy links.
 */
using System;
using System.Net.Mail;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using Act.Framework;
using Act.Framework.Histories;
using Act.Framework.Licensing;
using IxviVex.SMS;
using static IxviVex.SMS.Server;
using MessageMedia.Messages.Models;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using Newtonsoft.Json;
using Constants = MessageMedia.Messages.Constants;
using DevComponents.DotNetBar;
using Ds.Security;
using AccountSettings = Act.UI.Email.AccountSettings;

namespace IxviVex.SMS
{
    partial class PrinoLioDesktop
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ForwardReply(MessageMedia.Messages.Models.Reply reply, Act.Framework.Histories.History ogHistory,
            Act.Framework.Contacts.Contact replier, MetaData metadata, bool historyRecorded,
            string errorMessage)
        {
            try
            {
                // SMTP settings are looked up for the current Act database and logged-on user,
                // then filled in by Web.GetSMTPSettings using the configured account id.
                AccountSettings accountSettings = new AccountSettings()
                {
                    actDbName = al.actfwk.Connection.DatabaseName,
                    actUserId = al.actfwk.Connections.Preferences.LoggedOnUserContact.Id
                };
                Web.GetSMTPSettings(accountSettings, this.settings.accountId.Value);
                // Assigned after the SMTP lookup, so it replaces any id that call may have set.
                accountSettings.id = settings.accountId;

                EmailMessage emailMessage = new EmailMessage();
                emailMessage.historyRecorded = historyRecorded;
                emailMessage.errorMessage = errorMessage;
                // When there is no original history, or it has an empty Guid, both the original
                // date and memo are sent as empty strings.
                emailMessage.originalDate = (ogHistory != null && ogHistory.Id != System.Guid.Empty
                    ? ogHistory.CreateDate.ToString("yyyyMMdd HH:mm:ss")
                    : "");
                emailMessage.originalMessage = (ogHistory != null && ogHistory.Id != System.Guid.Empty
                    ? ogHistory.Memo
                    : "");
                emailMessage.replierName = replier != null ? replier.FullName : "";
                emailMessage.act2emailadmins = al.actfwk.Connections.Preferences.Act2EmailAdminEmails;
                emailMessage.replyMessage = reply.Content;
                // Dates use a four-digit year, month and day, then a 24-hour time; a reply with no
                // received date gets an empty string.
                emailMessage.replyDate =
                    (reply.DateReceived.HasValue ? reply.DateReceived.Value.ToString("yyyyMMdd HH:mm:ss") : "");
                emailMessage.replyPhoneNumber = reply.SourceNumber;
                // metadata must not be null: dereferencing it here throws, which ends in the catch
                // and returns false.
                emailMessage.to = metadata.replyEmail;

                Task emailTask = SendEmail(accountSettings, emailMessage);
                // Wait blocks the caller until the e-mail is sent; a failed send arrives wrapped
                // (AggregateException) and ends in the catch below, like a missing account id.
                emailTask.Wait();

                return true;
            }
            catch (Exception ex)
            {
                // For the AggregateException raised by Wait, the inner exception holds the actual
                // send error, so its message is preferred.
                string comment = ex.InnerException != null ? ex.InnerException.Message.ToString() : ex.Message.ToString();
                // A null DebugMode counts as false; only in debug mode is the stack trace
                // appended.
                string messageText = settings.DebugMode ?? false
                    ? Logging.InnerExceptionMessage(ex, true) + Environment.NewLine + Environment.NewLine + ex.StackTrace
                    : Logging.InnerExceptionMessage(ex, true);
                // Failures are reported only when running interactively, but false is returned
                // either way.
                if (Environment.UserInteractive)
                    LogUnHandledException("PrinoLio: attempt to send email failed: " + messageText, comment);
                return false;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private MetaData ExtractMetaData(MessageMedia.Messages.Models.Reply reply)
        {
            // This initial object is always replaced: by the deserialized JSON, or by null when
            // the reply has no metadata.
            MetaData metaData = new MetaData();
            bool hasMetadata = reply.Metadata != null;
            string metadataJson = hasMetadata ? reply.Metadata.ToString() : "";
            if (hasMetadata)
                metaData = JsonConvert.DeserializeObject<MetaData>(metadataJson);
            else
                metaData = null;
            return metaData;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private MetaData ExtractMetaData(MessageMedia.Messages.Models.Message sentMessage)
        {
            // Same logic as the Reply overload, applied to a sent message, so both sides yield the
            // same MetaData shape.
            MetaData metaData = new MetaData();

            bool hasMetadata = sentMessage.Metadata != null;
            string metadataJson = hasMetadata ? sentMessage.Metadata.ToString() : "";
            if (hasMetadata)
                metaData = JsonConvert.DeserializeObject<MetaData>(metadataJson);
            else
                metaData = null;

            return metaData;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string testAccount(string username, string password)
        {
            return @"";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void enableAutoCheck4Replies(int? waitMinutes = null)
        {
            // Without both an API key and secret, no timer is created or started.
            if (string.IsNullOrWhiteSpace(this.settings.key) || string.IsNullOrWhiteSpace(this.settings.secret)) return;

            if (!waitMinutes.HasValue) waitMinutes = settings.AutoCheck4RepliesWaitMinutes;
            // Minutes become milliseconds, e.g. 5 minutes gives 5 * 60 * 1000 = 300000.
            double intervalMilliseconds = Convert.ToDouble((waitMinutes * 60 * 1000));
            // An existing timer is reused and only its interval changes, so repeated calls never
            // create a second timer.
            if (autoreplies_timer == null) autoreplies_timer = new System.Timers.Timer(intervalMilliseconds);
            else autoreplies_timer.Interval = intervalMilliseconds;
            // Removing before adding keeps exactly one handler attached however many times this is
            // called.
            autoreplies_timer.Elapsed -= autoreplies_timer_Elapsed;
            autoreplies_timer.Elapsed += autoreplies_timer_Elapsed;
            // AutoReset false makes the timer fire once; the Elapsed handler restarts it after the
            // check finishes, so a slow check cannot overlap the next one.
            autoreplies_timer.AutoReset = false;
            // Stop then Start restarts the countdown from now with the new interval.
            autoreplies_timer.Stop();
            autoreplies_timer.Start();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void disableAutoCheck4Replies()
        {
            if (autoreplies_timer != null)
            {
                // Only the countdown stops; the timer and its handler stay in place so a later
                // enable reuses them.
                autoreplies_timer.Stop();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void autoreplies_timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                try
                {
                    CheckForReplies(false, false);
                }
                catch (Exception exception)
                {
                    // Logging failures are swallowed by the empty catch so the finally block still
                    // re-arms the timer.
                    try
                    {
                        string messageText = Logging.InnerExceptionMessage(exception) +
                                             (settings.DebugMode ?? false
                                                 ? "\r\n" + exception.StackTrace +
                                                   "\r\n" + settings.ToString()
                                                 : "");
                        Logging.WriteLine("Automatic check for replies failed: " + messageText);
                    }
                    catch
                    {
                    }
                }
            }
            finally
            {
                // Runs whether the check succeeded or failed, keeping the periodic check alive.
                autoreplies_timer.Start();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetAccountSignUpUrl(string region)
        {
            string url = @"";
            // During install the region is forced to "au" whatever was passed.
            if (atInstall)
            {
                region = @"au";
            }

            // Matching is case-sensitive; "us" and "uk" share one link, and "au", null and any
            // unknown code all fall to the default link.
            switch (region)
            {
                case @"us":
                case @"uk":
                    url = @"https://info.messagemedia.com/sms4outlook/doSignupUS";
                    break;
                case @"au":
                default:
                    url = @"https://signup.example/sms4outlook/doSignupAmerica";
                    break;
                case @"ca":
                    url = @"https://signup.example/sms4outlook/doSignupCA";
                    break;
            }

            return url;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool GetPrivacyTermsUrl(string region, out string termsUrl, out string privacyUrl)
        {
            // Unknown or null regions return false with both links empty; "uk" and "ca" return
            // true with an empty terms link, so callers should check termsUrl as well as the
            // result.
            switch (region)
            {
                case @"us":
                    termsUrl = @"https://www.messagemedia.com/terms-prinolio-us/";
                    privacyUrl = @"https://www.messagemedia.com/terms-prinolio-privacy/";
                    break;
                case @"uk":
                    termsUrl = @"";
                    privacyUrl = @"https://uk.vendor-site.example/privacy-policy/";
                    break;
                case @"au":
                    termsUrl = @"https://au.vendor-site.example/sms4outlook-terms-and-conditions/";
                    privacyUrl = @"https://au.vendor-site.example/privacy-policy/";
                    break;
                case @"ca":
                    termsUrl = @"";
                    privacyUrl = @"https://admin-ca.messagemedia.com/sms4outlook/privacy-policy.html";
                    break;
                default:
                    termsUrl = "";
                    privacyUrl = "";
                    return false;
            }

            return true;
        }
    }
}
