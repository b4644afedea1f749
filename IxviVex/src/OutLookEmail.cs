/*
 * Builds System.Net.Mail messages and sends them over SMTP, and appends a send record to a text
 * log. The shortest sendEmail overload passes an empty sender name and null name arrays to the
 * fifteen-parameter overload, which falls back to the username as sender, wraps errors raised
 * while building the message, and lets send errors propagate. The seventeen-parameter overload
 * adds Bcc recipients and, in an interactive session, shows build or send failures in a message
 * box before rethrowing them unchanged. logEmail works alone, writing one comma-separated line per
 * call to log.txt beside the executable.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Runtime.CompilerServices;
using System.Net.Mail;

namespace IxviVex
{

    public class OutLookEmail
    {
        #region External Dependencies

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void sendEmail(string _subject, string _body, bool htmlBody, string _from, string[] _to, string[] _cc, string[] attachments, string server, string username, string password, int port, Boolean ssl)
        {
            // Passing null name arrays means every recipient is added by address alone; _to, _cc
            // and attachments must not be null, because the callee reads their Length.
            sendEmail(_subject, _body, htmlBody, _from, "", _to, null, _cc, null, attachments, server, username, password, port, ssl);
        }



        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void sendEmail(string _subject, string _body, bool htmlBody, string _from, string _fromName, string[] _to, string[] _toNames, string[] _cc, string[] _ccNames, string[] attachments, string server, string username, string password, int port, Boolean ssl)
        {



            MailMessage mail = new MailMessage();
            mail.IsBodyHtml = htmlBody;
            string recipients = "";
            string testRecipients = "";
            // IsNullOrWhiteSpace treats a sender such as "  " as absent, and the username then
            // becomes the From address, so it must be a valid address in that case.
            bool hasFrom = !String.IsNullOrWhiteSpace(_from);
            bool hasFromName = !String.IsNullOrEmpty(_fromName);
            if (hasFrom == false)
            {
                mail.From = new MailAddress(username);
            }
            else if (hasFromName == true)
            {
                mail.From = new MailAddress(_from, _fromName);
            }
            else
            {
                mail.From = new MailAddress(_from);
            }
            mail.Subject = _subject;
            mail.Body = _body;
            testRecipients = string.Empty;

            try
            {
                //add addresses to mail
                for (int i = 0; i < _to.Length; i++)
                {
                    // A display name is used only when the names array exists and its entry at the
                    // same index is non-empty; a names array shorter than _to raises
                    // IndexOutOfRangeException, which the catch below wraps.
                    bool hasToNames = _toNames != null && !String.IsNullOrEmpty(_toNames[i]);
                    if (hasToNames == true)
                    {
                        mail.To.Add(new MailAddress(_to[i], _toNames[i]));
                    }
                    else
                    {
                        mail.To.Add(new MailAddress(_to[i]));
                    }
                    recipients += String.Concat(_to[i], Environment.NewLine);
                }

                //add address to mail.CC collection 
                for (int x = 0; x < _cc.Length; x++)
                {
                    if (_ccNames != null && !String.IsNullOrEmpty(_ccNames[x]))
                    {
                        mail.CC.Add(new MailAddress(_cc[x], _ccNames[x]));
                    }
                    else
                    {
                        mail.CC.Add(new MailAddress(_cc[x]));
                    }
                    testRecipients += String.Concat(_cc[x], Environment.NewLine);
                }

                // attach files to mail
                for (int j = 0; j < attachments.Length; j++)
                {
                    string attachment = attachments[j];
                    // Empty entries are skipped, so callers can leave unused attachment slots as
                    // "".
                    if (attachment != string.Empty)
                    {
                        mail.Attachments.Add(new Attachment(attachment));
                    }
                }
            }

            catch (Exception ex)
            {
                // Any failure while adding addresses or files, such as a malformed address or a
                // missing file, becomes a plain Exception with the original kept as InnerException
                // and its message appended after the fixed prefix.
                throw new Exception("ActEmail: Adding to address to mail message failed. - " + ex.Message, ex);
            }


            SmtpClient mailClient = new SmtpClient();


            mailClient.Host = server;


            mailClient.Port = port;

            // Default credentials are turned off, so the server sees either the credentials set
            // below or none at all.
            mailClient.UseDefaultCredentials = false;
            mailClient.EnableSsl = ssl;

            // With a null or empty username no credentials are attached and the client connects
            // anonymously; any exception from Send goes straight to the caller.
            if (username != null && username != string.Empty)
            {
                mailClient.Credentials = new System.Net.NetworkCredential(username, password);

            }
            mailClient.Send(mail);
        }




        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void sendEmail(string _subject, string _body, bool htmlBody, string _from, string _fromName, string[] _to, string[] _toNames, string[] _cc, string[] _ccNames, string[] _bcc, string[] _bccNames, string[] attachments, string server, string username, string password, int port, Boolean ssl)
        {


            MailMessage mail = new MailMessage();
            mail.IsBodyHtml = htmlBody;
            string recipients = "";
            string bccRecipients = "";
            string testRecipients = "";
            // Only string.Empty counts as no name here, so a null _fromName goes to
            // MailAddress(_from, null); nothing replaces a missing _from, and an invalid one
            // throws before the try block.
            bool hasFromName = _fromName != string.Empty;
            if (hasFromName == true)
            {
                mail.From = new MailAddress(_from, _fromName);
            }
            else
            {
                mail.From = new MailAddress(_from);
            }
            mail.Subject = _subject;
            mail.Body = _body;
            testRecipients = string.Empty;

            try
            {
                //add addresses to mail
                for (int i = 0; i < _to.Length; i++)
                {
                    // Here any non-null names array is applied to every entry, empty names
                    // included, and it must be at least as long as _to; the Cc and Bcc loops
                    // follow the same rule.
                    if (_toNames != null)
                    {
                        mail.To.Add(new MailAddress(_to[i], _toNames[i]));
                    }
                    else
                    {
                        mail.To.Add(new MailAddress(_to[i]));
                    }
                    recipients = String.Concat(recipients, _to[i], Environment.NewLine);
                }


                //add address to mail.CC collection 
                for (int x = 0; x < _cc.Length; x++)
                {
                    bool hasCCNames = _ccNames != null;
                    if (hasCCNames == true)
                    {
                        mail.CC.Add(new MailAddress(_cc[x], _ccNames[x]));
                    }
                    else
                    {
                        mail.CC.Add(new MailAddress(_cc[x]));
                    }
                    testRecipients += String.Concat(_cc[x], Environment.NewLine);
                }

                //add address to mail.Bcc collection
                for (int i = 0; i < _bcc.Length; i++)
                {
                    if (_bccNames != null)
                    {
                        mail.Bcc.Add(new MailAddress(_bcc[i], _bccNames[i]));
                    }
                    else
                    {
                        mail.Bcc.Add(new MailAddress(_bcc[i]));
                    }
                    bccRecipients += string.Concat(_bcc[i], Environment.NewLine);
                }

                // attach files to mail
                foreach (string attachement in attachments)
                {
                    if (attachement != string.Empty)
                    {
                        mail.Attachments.Add(new Attachment(attachement));
                    }
                }
            }

            catch (Exception ex)
            {
                // Failures are shown when a user session is interactive, then rethrown so no
                // message goes out with only part of its recipients or attachments.
                if (Environment.UserInteractive) MessageBox.Show("ActEmail: Adding to address to mail message failed. - " + ex.Message, ex.GetType().ToString());
                // A bare throw keeps the original exception type and stack trace, unlike the
                // wrapping done in the shorter overload.
                throw;
            }

            try
            {

                // send mail


                SmtpClient mailClient = new SmtpClient();

                mailClient.Host = server;


                mailClient.Port = port;

                // UseDefaultCredentials is left at the SmtpClient default in this overload;
                // credentials are set only for a non-empty username.
                mailClient.EnableSsl = ssl;
                if (username != null && username != string.Empty)
                {
                    mailClient.Credentials = new System.Net.NetworkCredential(username, password);
                }
                mailClient.Send(mail);
            }

            catch (Exception ex)
            {
                // Send failures are handled the same way, so every caller learns that nothing
                // was sent.
                if (Environment.UserInteractive) MessageBox.Show("ActEmail: Sending mail message failed. - " + ex.Message, ex.GetType().ToString());
                throw;
            }
        }
        #endregion

        #region Support Functions

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected static void logEmail(string to, string from, System.DateTime activitytime, string subject)
        {

            // The log sits in the application's startup folder, so every caller in the process
            // writes to the same file.
            string FileName = Application.StartupPath + "/log.txt";
            bool FileExists = File.Exists(FileName);

            // Opening in append mode creates the file when absent, which is why existence is
            // checked first.
            StreamWriter objWriter = new StreamWriter(FileName, true);
            // The header line is written only when the file did not exist before this call, so it
            // appears once at the top.
            if (!FileExists) objWriter.WriteLine("CALL ENDED FOR PATIENT");
            // Columns are write time, sender, recipient, subject, then activity time; the hh
            // specifier gives a 12-hour hour with no AM/PM marker, so 13:05 is written as 01:05.
            objWriter.WriteLine("{0}, {1}, {2}, {3}, {4}", DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss.fff"),
             from, to, subject, activitytime.ToString("yyyy-MM-dd hh:mm:ss.fff"));
            objWriter.Close();
        }
        #endregion
    }
}
