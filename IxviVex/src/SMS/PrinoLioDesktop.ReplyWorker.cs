/*
 * Polls the SMS provider for message replies on a background worker and handles each one in turn.
 * A reply whose metadata names the current Act database is recorded against contact history,
 * forwarded by email when the settings ask for it, and then confirmed with the provider. Replies
 * for any other database are logged and skipped. The worker result is a summary string built from
 * the processed count, and the three Email methods build the subject and the text and HTML bodies
 * of a forwarded reply.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using Act.Framework.Contacts;
using Act.Framework.Histories;
using MessageMedia.Messages.Models;

namespace IxviVex.SMS
{
    internal partial class PrinoLioDesktop
    {
        /// <summary>
        /// Background worker handler that expects e.Argument to be a boxed bool; the cast throws
        /// for any other type. checkAgain starts false and is only ever set false here, so the loop
        /// body runs once per call.
        /// </summary>
        private void BgwReplies_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            bool showSummary = (bool)e.Argument;
            bool checkAgain = false;
            int processed_replies_count = 0;
            try
            {
                do
                {
                    Logging.WriteLine("", false);

                    Logging.WriteLine("STARTING REVIEW OF MESSAGE REPLIES");

                    // A null list from the provider is handled the same way as an empty one and
                    // falls through to the "No replies found." branch.
                    List<MessageMedia.Messages.Models.Reply> replies = smsProvider.CheckForReplies();

                    if (replies is not null && replies.Count > 0)
                    {
                        Logging.WriteLine("Found new replies: " + replies.Count);

                        foreach (MessageMedia.Messages.Models.Reply r in replies)
                        {
                            PrinoLio_Reply forward_reply;
                            DateTime rec_date;

                            //extract meta per reply and skip extracting all metas in one shot
                            MetaData rMeta = ExtractMetaData(r);

                            //is reply for current database?
                            // A reply without metadata names no database and is skipped the same way.
                            if (rMeta?.dbName != al.actfwk.CurrentDatabase)
                            {
                                Logging.WriteLine("Reply skipped, not for the current database: " + r.SourceNumber);
                                Logging.WriteLine(rMeta?.ToDebugString());
                                continue;
                            }

                            // UTC timestamps are converted to the machine's local time, while
                            // Local or Unspecified values are used as they are. For example, 10:00
                            // UTC becomes 20:00 on a UTC+10 machine.
                            if (r.DateReceived.Value.Kind == DateTimeKind.Utc)
                            {
                                rec_date = r.DateReceived.Value.ToLocalTime(); //date received to local time
                            }
                            else
                            {
                                rec_date = r.DateReceived.Value;
                            }

                            Logging.WriteLine("", false);
                            Logging.WriteLine($"Initialising reply '{r.ReplyId}' ({rec_date}) from {r.SourceNumber}");
                            Logging.WriteLine("Message: " + r.Content);

                            // The "D" format gives 32 hex digits in hyphen-separated groups. The
                            // final false is the initial match state, which the next history step
                            // overwrites.
                            forward_reply = new PrinoLio_Reply(rec_date, r.SourceNumber, r.Content, r.MessageId.Value.ToString("D"), r.ReplyId.Value.ToString("D"), false);

                            string historyId = "";

                            string warningMessage = "";

                            string errorMessage = "";

                            string manageName = null;

                            Contact contact = null;

                            History ogHistory;

                            // The bool result of recordReplyHistory becomes MatchFound. Its out
                            // values (contact, original history and manage name) are then passed
                            // on to the email forward.
                            forward_reply.MatchFound = recordReplyHistory(r, rec_date, rMeta, out contact, out ogHistory, out manageName);

                            // A reply is emailed only when the settings ask for it (EmailReplies)
                            // and its metadata holds a non-empty reply address. The forward is
                            // attempted whether or not the history was recorded.
                            if (settings.EmailReplies == true && !string.IsNullOrEmpty(rMeta.replyEmail)) //null or empty
                            {
                                //forward as email
                                bool is_sent = ForwardReply(r, ogHistory, contact, rMeta, forward_reply.MatchFound, manageName);
                                if (is_sent)
                                {
                                    Logging.WriteLine("Reply forwarded as email.");
                                }
                                else
                                {
                                    Logging.WriteLine("Reply forward failed.");
                                }
                            }

                            // errorMessage is only assigned at its declaration in this method, so
                            // this writes its initial value.
                            Logging.WriteLine(errorMessage);

                            // The recorded-or-unmatched log line depends only on MatchFound, not
                            // on whether the email forward succeeded.
                            if (forward_reply.MatchFound)
                            {
                                if (string.IsNullOrWhiteSpace(warningMessage))
                                {
                                    Logging.WriteLine("Reply recorded for '" + (contact?.FullName ?? "") + " (" + (contact?.Company ?? "") + ")' history '" + historyId + "'");
                                }
                                else
                                {
                                    Logging.WriteLine("Reply recorded for '" + (contact?.FullName ?? "") + " (" + (contact?.Company ?? "") + ")' history '" + historyId + "' with warning: " + warningMessage);
                                }
                            }
                            else
                            {
                                Logging.WriteLine($"Reply '{r.ReplyId}' could not be matched and was not recorded");
                            }

                            // Every reply that gets past the database check is confirmed and
                            // counted, whether or not it was matched. Replies skipped for another
                            // database never reach this call.
                            smsProvider.ConfirmReply(r);
                            processed_replies_count++;
                        }

                        Logging.WriteLine("Deleting remote replies.");
                    }
                    else
                    {
                        checkAgain = false;
                        Logging.WriteLine("", false);
                        Logging.WriteLine("No replies found.");
                    }

                } while (checkAgain);
            }
            catch (Exception ex)
            {
                // Rethrows as a plain Exception with no inner exception, so the original type is
                // lost. The stack trace is appended to the message only when DebugMode is true,
                // and a null DebugMode counts as false.
                throw new Exception(ex.Message + (settings.DebugMode.GetValueOrDefault() ? ex.StackTrace : ""));
            }

            // Without a summary, a run that processed nothing returns null rather than a message.
            // With a summary, 3 processed replies give "3 message replies processed." and zero
            // gives "No message replies were found."
            if (!showSummary)
            {
                e.Result = (processed_replies_count > 0) ? "Replies processed." : null;
            }
            else if (processed_replies_count > 0)
            {
                e.Result = string.Format("{0} message replies processed.", processed_replies_count);
            }
            else
            {
                e.Result = "No message replies were found.";
            }
        }

        /// <summary>
        /// Returns the same subject for every name passed in.
        /// </summary>
        public string EmailSubject(string name) => "SMS reply digest";

        /// <summary>
        /// Builds the plain-text email body: a sender line, the reply content, the original history
        /// when one was found, and then a closing line.
        /// </summary>
        public string EmailBodyTEXT(History ogHistory, bool historyRecorded, Reply reply, string name, string errorMessage)
        {
            StringBuilder sb = new();
            // Arguments 0 and 1 are the same received timestamp, printed as a short date and a
            // short time in the current culture. This uses the provider's raw DateReceived, not
            // the local-time conversion done in the worker loop.
            sb.AppendLine(string.Format("FROM: {2} {3} AT {0:d} {1:t}", reply.DateReceived.Value, reply.DateReceived.Value, reply.SourceNumber, name));
            sb.AppendLine();
            sb.AppendLine(reply.Content);
            if (ogHistory is not null)
            {
                sb.AppendLine();
                sb.AppendLine(string.Format("This is the history details stored by {0} ({1:d} {2:t})", ogHistory.ManageUserName, ogHistory.Date, ogHistory.Date));
                sb.AppendLine();
                sb.AppendLine(ogHistory.Details);
            }

            sb.AppendLine();
            sb.AppendLine();
            // A recorded reply ends with a separator line, while an unrecorded one ends with the
            // given reason.
            if (historyRecorded)
            {
                sb.AppendLine("======================================================");
            }
            else
            {
                sb.AppendLine("Reason: " + errorMessage);
            }

            string str = sb.ToString();
            return str;
        }

        /// <summary>
        /// Builds the HTML email body as a single-column table with the same sections as the text
        /// body.
        /// </summary>
        public string EmailBodyHTML(History ogHistory, bool historyRecorded, Reply reply, string name, string errorMessage)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("<html><body>");
            sb.Append("<table" +
                      " style=\"font-family:arial, verdana, sans-serif;border-collapse:collapse\">");
            // The source number and name are HTML-encoded before insertion. The dates are inserted
            // as formatted text without encoding.
            sb.Append(string.Format("<tr><td><h2> FROM {2} AT {0:d} {1:t} </h2><h3>{3}</h3>", reply.DateReceived.Value, reply.DateReceived.Value, WebUtility.HtmlEncode(reply.SourceNumber), WebUtility.HtmlEncode(name)));
            sb.Append("</td></tr><tr><td>");
            sb.Append("<p style=\"font-family:verdana;size:1;background-color:white;\">" + WebUtility.HtmlEncode(reply.Content) + " </p>");
            if (ogHistory is not null)
            {
                sb.Append("</td></tr><tr><td>");
                sb.Append(string.Format("<h3>This is the history details stored by {0} ({1:d} {2:t})</h3>", WebUtility.HtmlEncode(ogHistory.ManageUserName), ogHistory.Date, ogHistory.Date));
                sb.Append("</td></tr><tr><td>");
                // The history details are encoded and wrapped in pre so that their line breaks and
                // spacing are kept.
                sb.Append("<pre>" + WebUtility.HtmlEncode(ogHistory.Details) + "</pre>");
            }

            sb.Append("</td></tr>");
            sb.Append("<tr><td colspan=\"8\"> </td></tr>");
            if (historyRecorded)
            {
                sb.Append("<tr><th colspan=\"8\">The reply was recorded in the contact history</th></tr>");
            }
            else
            {
                // The error message is encoded and shown in place of the "recorded" notice when
                // the history was not recorded.
                sb.Append("<tr><th colspan=\"8\">" + WebUtility.HtmlEncode(errorMessage) + "</th></tr>");
            }

            sb.Append("</table></body></html>");

            string str = sb.ToString();
            return str;
        }
    }
}
