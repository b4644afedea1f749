/*
 * Builds and sends SMTP mail and prepares HTML bodies with inline images. An instance configures
 * one SmtpClient from an EmailServer and works out its sender once. Its two SendEmail overloads
 * then fill a MailMessage with recipients, optional linked images and attachments from existing
 * files, and send it through that client. The static SendEmail configures a fresh client on each
 * call and accepts an explicit sender. GetHTML_FromHtml can strip Word markup through
 * FilterWordDocHTML and FilterStrings, rewrite "../images/" sources through EmbedImages and
 * GetImagePath, drop the head element, and return the EmailEmbeddedItem list that an instance
 * SendEmail needs to attach the images.
 */
using System;
using System.Net.Mail;
using System.IO;
using System.Collections.Generic;
using System.Net;
using System.Text;

namespace IxviVex
{
    public class Email
    {
        /// <summary>
        /// Read only by the array overload, and only when no To addresses are passed.
        /// </summary>
        public MailAddress defaultTo { get; set; }
        public SmtpClient smtp { get; set; }
        /// <summary>
        /// Set by the constructor; stays null when the server account name is blank, and messages
        /// then go out with a null From.
        /// </summary>
        public MailAddress from { get; set; }

        public Email(EmailServer emailServer)
        {
            // This assignment is process-wide: it sets the protocol for every ServicePointManager
            // connection in the process, not just this client.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            smtp = new SmtpClient(emailServer.serverName);
            smtp.UseDefaultCredentials = false;
            smtp.Credentials = new NetworkCredential(emailServer.serverAccountName, emailServer.serverPassword);
            smtp.Port = emailServer.port;
            smtp.EnableSsl = emailServer.useSSLTSL;

            // Returning here leaves the client fully configured but the sender null.
            if (string.IsNullOrWhiteSpace(emailServer.serverAccountName))
                return;
            // An account name containing "gmail.com" is used as the whole address; any other
            // account A on server S becomes "A@S", with A as the display name.
            if (emailServer.serverAccountName.Contains("gmail.com"))
                from = new MailAddress(emailServer.serverAccountName, emailServer.serverAccountName);
            else
              from = new MailAddress(emailServer.serverAccountName+"@"+emailServer.serverName, emailServer.serverAccountName);
        }
      
        public void SendEmail(string toEmailAddress, string toEmailName, string subject, string bodyText,
            bool htmlBody = false, List<EmailEmbeddedItem> emailImages = null, string[] ccEmailAddresses = null, string[] attachmentFilenames = null)
        {
            MailMessage message = new MailMessage();
            MailAddress to = new MailAddress(toEmailAddress, toEmailName);

            message.From = from;
            message.To.Add(to);
            // A null array makes ?.Length null, and null > 0 is false, so a missing CC list is
            // simply skipped.
            if(ccEmailAddresses?.Length > 0)
            {
                foreach (string cc in ccEmailAddresses)
                    message.CC.Add(cc);
            }
            message.Subject = subject;
            message.Body = bodyText;
            message.IsBodyHtml = htmlBody;
            // Images are linked only for HTML bodies; with htmlBody false the emailImages list is
            // ignored.
            if(htmlBody && emailImages != null && emailImages.Count > 0)
            {
                // The HTML view repeats bodyText so that "cid:" references in it can resolve
                // against the ContentIds of the linked resources added below.
                AlternateView avHTML = AlternateView.CreateAlternateViewFromString(bodyText, null, "text/html");

                foreach (EmailEmbeddedItem item in emailImages)
                {
                    // Every linked resource is labelled image/jpeg, whatever the file's real
                    // format.
                    LinkedResource pic = new LinkedResource(item.Filename, new System.Net.Mime.ContentType("image/jpeg"));
                    // The cId must equal the value after "cid:" in the body, as EmbedImages
                    // produces.
                    pic.ContentId = item.cId;
                    // Add the Image to the Alternate view
                    avHTML.LinkedResources.Add(pic);
                }
                // Add the view to the Mail message
                message.AlternateViews.Add(avHTML);
            }
            if(attachmentFilenames?.Length > 0)
            {
                foreach (string filename in attachmentFilenames)
                {
                    // Blank or nonexistent filenames are skipped silently rather than failing the
                    // send.
                    if(!string.IsNullOrWhiteSpace(filename) && File.Exists(filename))
                        message.Attachments.Add(new Attachment(filename));
                }
            }
            smtp.Send(message);
        }

        /// <summary>
        /// Names are parallel arrays: toNames, ccNames and bccNames each need at least as many
        /// entries as their address arrays, or indexing throws IndexOutOfRangeException.
        /// </summary>
        public void SendEmail(string[] toEmails, string[] toNames, string subject, string bodyText, 
            bool htmlBody = false, List<EmailEmbeddedItem> emailImages = null, string[] ccEmails = null, string[] ccNames = null, string[] bccEmails = null, string[] bccNames = null, string[] attachmentFilenames = null)
        {
            MailMessage message = new MailMessage();

            message.From = from;
            if (toEmails?.Length > 0)
            {
                for(int i = 0; i < toEmails.Length; i++)
                {
                    MailAddress to = new MailAddress(toEmails[i], toNames[i]);
                    message.To.Add(to);
                }
            }
            else
            {
                // If toEmails is empty and defaultTo is null, the message has no To recipient at
                // all.
                if (defaultTo != null)
                    message.To.Add(defaultTo);
            }
            if(ccEmails?.Length > 0)
            {
                for (int i = 0; i < ccEmails.Length; i++)
                {
                    MailAddress cc = new MailAddress(ccEmails[i], ccNames[i]);
                    message.CC.Add(cc);
                }
            }
            if(bccEmails?.Length > 0)
            {
                for (int i = 0; i < bccEmails.Length; i++)
                {
                    MailAddress bcc = new MailAddress(bccEmails[i], bccNames[i]);
                    message.Bcc.Add(bcc);
                }
            }
            message.Subject = subject;
            message.Body = bodyText;
            message.IsBodyHtml = htmlBody;
            if (htmlBody && emailImages != null && emailImages.Count > 0)
            {
                AlternateView avHTML = AlternateView.CreateAlternateViewFromString(bodyText, null, "text/html");

                foreach (EmailEmbeddedItem item in emailImages)
                {
                    LinkedResource pic = new LinkedResource(item.Filename, new System.Net.Mime.ContentType("image/jpeg"));
                    pic.ContentId = item.cId;
                    // Add the Image to the Alternate view
                    avHTML.LinkedResources.Add(pic);
                }
                // Add the view to the Mail message
                message.AlternateViews.Add(avHTML);
            }
            if (attachmentFilenames?.Length > 0)
            {
                foreach (string filename in attachmentFilenames)
                {
                    if (!string.IsNullOrWhiteSpace(filename) && File.Exists(filename))
                        message.Attachments.Add(new Attachment(filename));
                }
            }
            smtp.Send(message);
        }
        /// <summary>
        /// Validity means only that the MailAddress constructor accepts the string; null, empty or
        /// malformed input throws and yields false.
        /// </summary>
        public static bool isValidEmailAddress(string emailAddress)
        {
            bool valid;
            try
            {
                MailAddress address = new MailAddress(emailAddress);
                valid = true;
            }
            catch (Exception)
            {
                valid = false;
            }
            return valid;
        }
        /// <summary>
        /// The sender comes from fromEmailAddress (display name falling back to the address), else
        /// from the account name by the same rule as the constructor, else null. This overload
        /// never links images.
        /// </summary>
        public static void SendEmail(EmailServer emailServer,
                                    string toEmailAddress, string toEmailName, string subject, string bodyText,
                                    bool htmlBody = false, string fromEmailAddress = null, string fromEmailName = null, string[] ccEmailAddresses = null,
                                    string[] attachmentFilenames = null)
        {
            MailMessage message = new MailMessage();
            MailAddress from = null;
            bool fromEmailAddressEntered = !string.IsNullOrWhiteSpace(fromEmailAddress);

            if (fromEmailAddressEntered)
            {
                from = new MailAddress(fromEmailAddress, string.IsNullOrWhiteSpace(fromEmailName) ? fromEmailAddress : fromEmailName);
            }
            else if (!string.IsNullOrWhiteSpace(emailServer.serverAccountName))
            {
                if (emailServer.serverAccountName.Contains("gmail.com"))
                {
                    from = new MailAddress(emailServer.serverAccountName, emailServer.serverAccountName);
                }
                else
                {
                    from = new MailAddress(emailServer.serverAccountName + "@" + emailServer.serverName, emailServer.serverAccountName);
                }
            }
            MailAddress to = new MailAddress(toEmailAddress, toEmailName);

            message.From = from;
            message.To.Add(to);
            if(ccEmailAddresses?.Length > 0)
            {
                foreach (string cc in ccEmailAddresses)
                    message.CC.Add(cc);
            }
            message.Subject = subject;
            message.Body = bodyText;
            message.IsBodyHtml = htmlBody;
            if (attachmentFilenames?.Length > 0)
            {
                foreach (string filename in attachmentFilenames)
                {
                    if (!string.IsNullOrWhiteSpace(filename) && File.Exists(filename))
                        message.Attachments.Add(new Attachment(filename));
                }
            }
            // The client is built per call and does not touch the instance client or the
            // process-wide protocol setting.
            SmtpClient client = new SmtpClient(emailServer.serverName);

            client.Credentials = new NetworkCredential(emailServer.serverAccountName, emailServer.serverPassword);
            client.Port = emailServer.port;
            client.EnableSsl = emailServer.useSSLTSL;
            client.Send(message);
        }

        /// <summary>
        /// IMAGES is empty unless a "../images/" source is found and embedded; the caller passes it
        /// to an instance SendEmail together with the returned HTML.
        /// </summary>
        public static string GetHTML_FromHtml(string HTML, string TEMPLATEFILENAME, bool FilterHTML, string folderSuffix, string tempFilePath, out List<EmailEmbeddedItem> IMAGES)
        {
            IMAGES = new List<EmailEmbeddedItem>();
            try
            {
                if (FilterHTML)
                    HTML = Email.FilterWordDocHTML(HTML);
                if (HTML.Contains(" src=\"../images/"))
                {
                    // Example: template "C:\t\letter.htm" with suffix "_files" gives
                    // "C:\t\letter_files\images\".
                    if(string.IsNullOrEmpty(tempFilePath))
                        tempFilePath = Path.Combine(Path.GetDirectoryName(TEMPLATEFILENAME), Path.GetFileNameWithoutExtension(TEMPLATEFILENAME))+folderSuffix+"\\images\\";
                    HTML = Email.EmbedImages(HTML, tempFilePath, out IMAGES);
                }
                // Only "<head " with a trailing space matches, so a bare "<head>" is left in
                // place.
                int index = HTML.IndexOf("<head ", 0, StringComparison.CurrentCultureIgnoreCase);
                if (index >= 0)
                {
                    StringBuilder builder = new StringBuilder(HTML.Length);
                    builder.Append(HTML, 0, index - 0);
                    index = HTML.IndexOf("</head>", index, StringComparison.CurrentCultureIgnoreCase);
                    // If no "</head>" follows, nothing after "<head " is appended, so the rest of
                    // the HTML is dropped.
                    if (index >= 0)
                        builder.Append(HTML, (index + "</head>".Length), (HTML.Length - (index + "</head>".Length)));
                    HTML = builder.ToString();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return HTML;
        }

        /// <summary>
        /// Each pass takes the next "../images/" path and replaces every occurrence of that path
        /// text. Replacing removes the search marker, so the loop ends. Repeated paths therefore
        /// yield a single IMAGES entry.
        /// </summary>
        public static string EmbedImages(string messageBody, string tempFilePath, out List<EmailEmbeddedItem> IMAGES)
        {
            IMAGES = new List<EmailEmbeddedItem>();
            int index = 0;
            string relativePath;
            while (Email.GetRelativeImagePath(messageBody, ref index, out relativePath))
            {
                // A skipped path is left unchanged; the search can still move on, because
                // GetImagePath has already moved index past its opening quote.
                if (string.IsNullOrEmpty(relativePath) || relativePath.IndexOf("http") != -1 || relativePath.StartsWith("http"))
                    continue;
                string newValue = "";
                string imageFilePath = tempFilePath + Email.GetDocumentName(relativePath);
                if (File.Exists(imageFilePath))
                {
                    string filename = (tempFilePath + Email.GetDocumentName(relativePath)).Replace("/", "\\");
                    // The index in the content id is the position just past the opening quote,
                    // e.g. "pic.jpg@57", which keeps the ids of different images apart.
                    string contentId = Path.GetFileName(filename) + "@" + index.ToString();
                    newValue = string.Format(@"<img style=""color: grey;"" alt= ""inline image"" src= ""cid:{0}"">", contentId);
                    IMAGES.Add(new EmailEmbeddedItem() { Filename = filename, cId = contentId });
                }
                // When the file is missing, newValue stays empty, so the path is deleted from the
                // body rather than left unresolved.
                messageBody = messageBody.Replace(relativePath, newValue);
            }
            return messageBody;
        }

        /// <summary>
        /// Returns the text after the first backslash, e.g. "a\b.jpg" gives "b.jpg"; with no
        /// backslash IndexOf returns -1 and the whole string comes back.
        /// </summary>
        public static string GetDocumentName(string relativePath)
        {
            return relativePath.Substring(relativePath.IndexOf(@"\") + 1);
        }

        public static bool GetRelativeImagePath(string messageBody, ref int index, out string relativePath)
        {
            if (GetImagePath(messageBody, ref index, out relativePath))
                return true;
            else
                return false;
        }

        /// <summary>
        /// Returns the text between the opening quote and the next double quote; a missing closing
        /// quote makes the length negative and Substring throws.
        /// </summary>
        public static bool GetImagePath(string messageBody, ref int index, out string imagePath)
        {
            int index_tmp;
            bool res;
            int idx1_tmp;
            int idx2_tmp;
            imagePath = string.Empty;
            // The match includes the leading space and quote; skipping six characters (space, s,
            // r, c, =, quote) lands just past the quote, so the returned path starts after it.
            if ((index_tmp = messageBody.IndexOf(" src=\"../images/", index)) != -1)
            {
                idx1_tmp = index_tmp + 6;
                idx2_tmp = messageBody.IndexOf(@"""", idx1_tmp);
                // index moves only past the opening quote, so the next search restarts inside this same path
                // unless the caller removes or replaces it.
                index = idx1_tmp;
                imagePath = messageBody.Substring(idx1_tmp, idx2_tmp - idx1_tmp);
                res = true;
            }
            else
            {
                res = false;
            }
            return res;
        }

        public static string FilterWordDocHTML(string messageBody)
        {
            messageBody = messageBody.Replace("< html", "<htmlHIDE");
            // The broad "<!--[if" pass runs first, so the narrower mso and !vml passes only catch
            // what it left behind. Each removal ends at the first "<![endif]-->" after the opener.
            messageBody = Email.FilterStrings(messageBody, "<!--[if", "<![endif]-->");
            messageBody = Email.FilterStrings(messageBody, "<!--[if mso", "<![endif]-->");
            messageBody = Email.FilterStrings(messageBody, "<!--[if !vml]-->", "<![endif]-->");
            // These passes remove the Office namespace tags themselves (w, m, v, o prefixes) but
            // keep the text between an opening and a closing tag.
            messageBody = Email.FilterStrings(messageBody, "<w:", ">");
            messageBody = Email.FilterStrings(messageBody, "</w:", ">");
            messageBody = Email.FilterStrings(messageBody, "<m:", ">");
            messageBody = Email.FilterStrings(messageBody, "</m:", ">");
            messageBody = Email.FilterStrings(messageBody, "<v:", ">");
            messageBody = Email.FilterStrings(messageBody, "</v:", ">");
            messageBody = Email.FilterStrings(messageBody, "<o:", ">");
            messageBody = Email.FilterStrings(messageBody, "</o:", ">");
            // Removes stray terminators whose openers the passes above have already taken.
            messageBody = messageBody.Replace("<![endif]-->", string.Empty);
            messageBody = messageBody.Replace("<!--[if !supportEmptyParas]-->", string.Empty);
            messageBody = messageBody.Replace("<!-- /* Style Definitions */", string.Empty);
            // The final pass deletes every remaining HTML comment, so it has to follow the
            // conditional passes, which need their own end markers.
            messageBody = Email.FilterStrings(messageBody, "<!--", "-->");
            return messageBody;
        }

        /// <summary>
        /// Removes each span from startTag through the first following endTag, and assumes an
        /// endTag always follows. Example: "a&lt;w:x&gt;b" with "&lt;w:" and "&gt;" gives "ab".
        /// </summary>
        public static string FilterStrings(string messageBody, string startTag, string endTag)
        {
            int startIndex = 0;
            while (true)
            {
                int index;
                if ((index = messageBody.IndexOf(startTag, startIndex)) == -1)
                {
                    return messageBody;
                }
                // Adding endTag.Length makes the removal include the end tag: in "a<w:x>b", ">"
                // sits at 5, so endIndex is 6 and five characters from index 1 go.
                int endIndex = messageBody.IndexOf(endTag, index + startTag.Length) + endTag.Length;
                messageBody = messageBody.Remove(index, endIndex - index);
                // Resuming at the removal point catches a span that now begins exactly where the
                // last one was cut out.
                startIndex = index;
            }
        }
    }
}
