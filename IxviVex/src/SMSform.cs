/*
 * Drives an SMS compose dialog: it counts message segments as the user types, loads and saves
 * message text files, merges a template with the current contact and activity, and sends through a
 * background worker. SendMessage_DoWork chooses between a paid-account send through SendSMS and a
 * trial send, then returns a contact list, a single message or a message list.
 * SendMessage_RunWorkerCompleted reads that result, records histories and last-sent dates for
 * successful trial sends, and either closes the form with OK or re-enables the buttons.
 * TemplateText is shared state: Open sets it, UpdateMessageText renders it into txtMessage, and
 * the TextChanged handler keeps it or drops it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

using Microsoft.VisualBasic;

using Act.Framework.Activities;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Groups;
using Act.Framework.Histories;
using Act.Framework.Opportunities;
using Act.Framework.Security;
using Act.Framework.Serialization;
using Act.Shared;
using Act.Shared.Collections;
using Act.Shared.Windows.Forms;

namespace IxviVex
{
    internal partial class SMSform : Form
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SendMessage_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            checked
            {
                // A worker exception makes e.Result throw, so it is reported first and the form stays
                // open for a retry.
                if (e.Error != null)
                {
                    MessageBox.Show(e.Error.Message, "SMS Sent Failure", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    enableControls(true);
                    return;
                }
                // Null: nothing was sent. A contact list: those a paid send reached (SendSMS has
                // recorded their histories).
                if (e.Result == null)
                {
                    MessageBox.Show("No message was sent.", "SMS Sent Failure", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    enableControls(true);
                    return;
                }
                // Only the paid path returns a ContactList, so it needs no history work here and
                // goes straight to the success message and close.
                if (e.Result is ContactList)
                {
                    MessageBox.Show(string.Format("{0} message(s) sent", ((ContactList)e.Result).Count), "Success", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    DialogResult = DialogResult.OK;
                    Close();
                    return;
                }
                if (e.Result != null)
                {
                    if (e.Result is List<SMS.sms>)
                    {
                        List<SMS.sms> lstListtext = e.Result as List<SMS.sms>;
                        if (lstListtext != null && lstListtext.Count > 0)
                        {
                            // The first element's status stands for the whole batch, because the
                            // trial list send in DoWork stores its single status string on index 0
                            // only.
                            string strListtext = lstListtext[0].sendStatus;
                            // An empty status counts as success, as does any text containing
                            // "statusCode=201". For example, "statusCode=201 ..." passes, while
                            // "statusCode=400 ..." fails.
                            if (string.IsNullOrEmpty(strListtext) || strListtext.Contains("statusCode=201"))
                            {
                                foreach (SMS.sms objListtext in lstListtext)
                                {
                                    // Each message is matched back to its contact by id. Messages
                                    // whose contact is no longer found get no history and no
                                    // last-sent date, but they still count towards the success.
                                    Contact currentContactWork = SMS.PrinoLioDesktop.instance.al.Contacts.GetContactBy_Id(objListtext.contactId);
                                    if (currentContactWork != null)
                                    {
                                        ((SMS.PrinoLioDesktop)app).recordHistory(currentContactWork, ((SMS.PrinoLioDesktop)app).al.Users.GetMyRecord(null), objListtext.phoneNumber, txtMessage.Text, objListtext.messageId == null ? "" : objListtext.messageId.ToString(), txtReplyEmail.Text, SMS.ActionType.Send);
                                        SetLastSent(app, currentContactWork, DateTime.Now);
                                    }
                                }
                                MessageBox.Show(strListtext, "Success", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                DialogResult = DialogResult.OK;
                                Close();
                            }
                            else
                            {
                                MessageBox.Show(strListtext, "SMS Sent Failure", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                enableControls(true);
                            }
                        }
                    }
                    else if (e.Result is SMS.sms)
                    {
                        SMS.sms objListtext = e.Result as SMS.sms;
                        // The single trial send always belongs to currentcontact, so the history
                        // is written against that field, not looked up by the message's contactId.
                        if (string.IsNullOrEmpty(objListtext.sendStatus) || objListtext.sendStatus.Contains("statusCode=201"))
                        {
                            SMS.PrinoLioDesktop.instance.recordHistory(currentcontact, ((SMS.PrinoLioDesktop)app).al.Users.GetMyRecord(null), objListtext.phoneNumber, txtMessage.Text, objListtext.messageId == null ? "" : objListtext.messageId.ToString(), txtReplyEmail.Text, SMS.ActionType.Send);
                            SetLastSent(app, currentcontact, DateTime.Now);
                            MessageBox.Show("Message Sent", "Success", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            DialogResult = DialogResult.OK;
                            Close();
                        }
                        else
                        {
                            MessageBox.Show(objListtext.sendStatus, "SMS Sent Failure", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            enableControls(true);
                        }
                    }
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SendMessage_DoWork(object sender, DoWorkEventArgs e)
        {
            // The argument is either one SMS.sms or a List<SMS.sms>. This flag decides how it is
            // unpacked on both paths.
            bool singleMessage = e.Argument is SMS.sms;
            // An account with its own key sends through the gateway (SendSMS records each history);
            // the trial send below is for trial accounts only.
            if (((SMS.PrinoLioDesktop)app).settings.inTrial != true)
            {
                // A single message is wrapped in a one-item list so that SendSMS always receives a
                // list.
                List<SMS.sms> messages = singleMessage ? new List<SMS.sms> { (SMS.sms)e.Argument } : (List<SMS.sms>)e.Argument;
                e.Result = ((SMS.PrinoLioDesktop)app).SendSMS(messages, out ContactList failedToSendTo);
                return;
            }
            checked
            {
                if (singleMessage)
                {
                    SMS.sms objListtext = e.Argument as SMS.sms;
                    if (objListtext != null)
                    {
                        if (currentcontact == null)
                        {
                            // Exceptions thrown here reach RunWorkerCompleted as e.Error, so the
                            // user sees this text and the form stays open.
                            throw new Exception("Unable to locate contact specified in send message request");
                        }
                        if (((SMS.PrinoLioDesktop)app).hasOptedOut(currentcontact))
                        {
                            throw new Exception("Unable to send message because recipient has opted out of receiving SMS messages.");
                        }
                        // .Result blocks the worker thread until the trial send finishes. This is
                        // acceptable here because the call runs off the UI thread.
                        string result = SMS.PrinoLioDesktop.SendTrial(objListtext, ((SMS.PrinoLioDesktop)app).settings.trialAccount).Result;
                        objListtext.sendStatus = result;
                        e.Result = objListtext;
                    }
                }
                else
                {
                    if (e.Argument is List<SMS.sms>)
                    {
                        List<SMS.sms> lstListtext = e.Argument as List<SMS.sms>;
                        String result = SMS.PrinoLioDesktop.SendTrial(lstListtext, ((SMS.PrinoLioDesktop)app).settings.trialAccount).Result;

                        if (lstListtext != null)
                        {
                            if (lstListtext.Count > 0)
                            {
                                // Only the first message receives the batch status, which
                                // RunWorkerCompleted then reads back as the outcome for all of
                                // them.
                                lstListtext[0].sendStatus = result;
                            }
                            e.Result = lstListtext;
                        }
                    }
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void enableControls(bool enable)
        {
            // Send and Cancel are always enabled or disabled together.
            btnCancel.Enabled = (btnSend.Enabled = enable);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SMSform_Load(object sender, EventArgs e)
        {
            getReplyEmailAddress();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void txtMessage_TextChanged(object sender, EventArgs e)
        {
            UpdateCharacterCount();
            // A loaded template follows the user's edits only in lookup mode. In any other mode,
            // typing discards the template, so a later UpdateMessageText leaves the typed text
            // alone.
            if (!string.IsNullOrEmpty(TemplateText))
            {
                if (rbLookup.Checked)
                {
                    TemplateText = txtMessage.Text;
                }
                else
                {
                    TemplateText = null;
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UpdateCharacterCount()
        {
            // Converting to ASCII and back replaces every non-ASCII character with '?'. If the
            // round trip changes the text, it contained characters that need Unicode encoding.
            byte[] arrBytes = Encoding.ASCII.GetBytes(txtMessage.Text);
            string strText = Encoding.ASCII.GetString(arrBytes);
            bool isUnicode = txtMessage.Text != strText;
            int length = strText.Length;
            // Divisors are characters per segment: 160 for a single plain segment, 153 once the
            // message is split, 70 and 67 for Unicode. For example, 200 plain characters give
            // 200/153, which rounds up to 2. Exactly 70 Unicode characters give 1, and 71 give
            // 71/67, which rounds up to 2. Empty text gives 0.
            double fwd = 160;
            if (!isUnicode && length > 160)
            {
                fwd = 153;
            }
            if (isUnicode)
            {
                fwd = 70;
                if (length > 70)
                {
                    fwd = 67;
                }
            }
            double count = Math.Ceiling(length / fwd);
            if (rbLookup.Checked)
            {
                // In lookup mode, each recipient in currentlookup gets its own copy, so segments
                // multiply. For example, 2 segments times 3 recipients shows 6 messages.
                count *= currentlookup.Count;
            }

            StringBuilder sb_messageCount = new System.Text.StringBuilder();
            sb_messageCount.Append(string.Format("Character Count: {0} Char{1}", length, length == 1 ? "" : "s"));
            sb_messageCount.Append(string.Format(" ({0} Message{1})", count, count == 1.0 ? "" : "s"));
            if (isUnicode)
            {
                sb_messageCount.Append(" Unicode");
            }
            lblCount.Text = sb_messageCount.ToString();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UpdateMessageText()
        {
            // The handler is detached so that setting Text from code does not reach
            // txtMessage_TextChanged, which would otherwise null TemplateText outside lookup mode.
            // Each -= removes at most one subscription and is a no-op when none remain. The single
            // += at the end re-attaches it.
            txtMessage.TextChanged -= txtMessage_TextChanged;
            txtMessage.TextChanged -= txtMessage_TextChanged;
            if (!string.IsNullOrEmpty(TemplateText))
            {
                if (ccbContacts != null && ccbContacts.Visible)
                {
                    // With more than one contact checked, the raw template is shown, since no
                    // single contact's values can be merged into it.
                    if (ccbContacts.CheckedItems.Count > 1)
                    {
                        txtMessage.Text = TemplateText;
                    }
                    else
                    {
                        txtMessage.Text = ((SMS.PrinoLioDesktop)app).mailMerge.MergeText(TemplateText, currentcontact, null, null, null, currentactivity, null, null, null, null);
                    }
                }
                else
                {
                    // Lookup mode, or an activity with several lookup entries, also shows the raw
                    // template. Otherwise the text is merged for currentcontact and
                    // currentactivity.
                    if (rbLookup.Checked || (currentactivity != null && currentlookup != null && currentlookup.Count > 1))
                    {
                        txtMessage.Text = TemplateText;
                    }
                    else
                    {
                        txtMessage.Text = ((SMS.PrinoLioDesktop)app).mailMerge.MergeText(TemplateText, currentcontact, null, null, null, currentactivity, null, null, null, null);
                    }
                }
            }
            // Called directly because the detached handler did not update the count for this
            // change.
            UpdateCharacterCount();
            txtMessage.TextChanged += txtMessage_TextChanged;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void tsBtnOpen_Click(object sender, EventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.InitialDirectory = ((SMS.PrinoLioDesktop)app).al.templatepath;
            dialog.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*";
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                StreamReader reader = new StreamReader(dialog.FileName);
                // The whole file becomes the template and is then rendered through
                // UpdateMessageText, which may merge contact fields into the visible text.
                TemplateText = reader.ReadToEnd();
                reader.Close();
                UpdateMessageText();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void tsBtnSave_Click(object sender, EventArgs e)
        {
            SaveFileDialog dialog = new SaveFileDialog();
            dialog.InitialDirectory = ((SMS.PrinoLioDesktop)app).al.templatepath;
            dialog.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*";
            dialog.DefaultExt = "txt";
            dialog.FileName = "Short-Message.txt";
            if (dialog.ShowDialog() == DialogResult.OK)
            {
                StreamWriter writer = new StreamWriter(dialog.FileName, false);
                // The visible text is what gets saved, so a merged template is written with the
                // contact's values filled in. An existing file of the same name is overwritten,
                // not appended to.
                writer.Write(txtMessage.Text);
                writer.Close();
            }
        }
    }
}
