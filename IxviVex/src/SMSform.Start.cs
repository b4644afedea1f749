using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Act.Framework.Activities;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Groups;
using Act.Shared.Windows.Forms;
using Act.UI;

namespace IxviVex
{
    /// <summary>
    /// The send form's start: the recipients it is opened for (the current contact and lookup, a
    /// group or a company), its phone-field choice and the Send button.
    /// </summary>
    internal partial class SMSform
    {
        private object app;
        private Contact currentcontact;
        private IActivity currentactivity;
        private ContactList currentlookup;
        private string TemplateText;
        private CheckedComboBox ccbContacts;

        /// <summary>
        /// For the host's current contact; "lookup" sends to the current contact list.
        /// </summary>
        public SMSform() : this(ActApplication.Instance.ApplicationState.CurrentContactList, ActApplication.Instance.ApplicationState.CurrentContact)
        {
        }

        public SMSform(Group group) : this(group.GetContacts(null), null)
        {
            rbLookup.Checked = true;
        }

        public SMSform(Company company) : this(company.GetContacts(null), null)
        {
            rbLookup.Checked = true;
        }

        private SMSform(ContactList lookup, Contact contact)
        {
            app = SMS.PrinoLioDesktop.instance;
            InitializeComponent();
            currentlookup = lookup ?? ((SMS.PrinoLioDesktop)app).al.actfwk.Contacts.GetContactsByID(null, new Guid[0]);
            currentcontact = contact ?? (currentlookup.Count > 0 ? currentlookup[0] : null);
            rbContact.Checked = true;
            rbContact.Enabled = currentcontact != null;
            // The designer's two names are placeholders; the database's phone fields replace them.
            cmbPhoneField.Items.Clear();
            foreach (ContactFieldDescriptor fd in ((SMS.PrinoLioDesktop)app).al.actfwk.Contacts.GetContactFieldDescriptors(new FieldDataType[] { FieldDataType.Phone }))
                cmbPhoneField.Items.Add(new ListItem(fd.DisplayName, fd));
            if (cmbPhoneField.Items.Count > 0)
                cmbPhoneField.SelectedIndex = 0;
            // The default template setting is a file (chosen in Account Settings); its text is the template.
            string template = ((SMS.PrinoLioDesktop)app).settings.DefaultTemplate;
            if (System.IO.File.Exists(template))
                TemplateText = System.IO.File.ReadAllText(template);
            lblTrial.Text = ((SMS.PrinoLioDesktop)app).settings.inTrial == true ? ((SMS.PrinoLioDesktop)app).settings.trialAccount.trialStatus : "";
            // Above the per-send limit the warning and its override show (see chkOverrideLimit_CheckedChanged).
            bool overLimit = currentlookup.Count > ((SMS.PrinoLioDesktop)app).settings.maxMessagesPerSend;
            lblOverLimit.Visible = chkOverrideLimit.Visible = overLimit;
            btnSend.Enabled = !overLimit;
            UpdateMessageText();
        }

        private void getReplyEmailAddress()
        {
            txtReplyEmail.Text = ((SMS.PrinoLioDesktop)app).getMyReplyToEmailAddress();
        }

        private void rbLookup_CheckedChanged(object sender, EventArgs e)
        {
            UpdateMessageText();
        }

        /// <summary>
        /// Above the per-send limit (the only time the box shows) Send stays disabled unless the limit is overridden.
        /// </summary>
        private void chkOverrideLimit_CheckedChanged(object sender, EventArgs e)
        {
            btnSend.Enabled = chkOverrideLimit.Checked;
        }

        private void SMSform_FormClosing(object sender, FormClosingEventArgs e)
        {
            ((SMS.PrinoLioDesktop)app).saveReplyEmailAddress(txtReplyEmail.Text);
        }

        /// <summary>
        /// One message to the current contact, or one per contact of the lookup, sent by the worker.
        /// </summary>
        private void btnSend_Click(object sender, EventArgs e)
        {
            List<SMS.sms> messages = getMessages();
            if (messages.Count == 0)
            {
                MessageBox.Show("No recipient has a number in the chosen phone field.", "Send SMS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            enableControls(false);
            BackgroundWorker worker = new BackgroundWorker();
            worker.DoWork += SendMessage_DoWork;
            worker.RunWorkerCompleted += SendMessage_RunWorkerCompleted;
            worker.RunWorkerAsync(rbLookup.Checked ? (object)messages : messages[0]);
        }

        /// <summary>
        /// One message per recipient with a number in the chosen phone field who has not opted out,
        /// its text merged for that contact.
        /// </summary>
        internal List<SMS.sms> getMessages()
        {
            SMS.PrinoLioDesktop desktop = (SMS.PrinoLioDesktop)app;
            string phoneField = ((ContactFieldDescriptor)((ListItem)cmbPhoneField.SelectedItem).Value).DisplayName;
            List<SMS.sms> messages = new List<SMS.sms>();
            foreach (Contact contact in rbLookup.Checked ? currentlookup.Cast<Contact>() : new[] { currentcontact })
            {
                // FormatPhoneNumber throws on a blank number, so those contacts are skipped first.
                Act.Framework.Phones.PhoneNumber number = desktop.al.Contacts.getField_Phone(contact, phoneField);
                if (number == null || string.IsNullOrWhiteSpace(number.LocalNumber) || desktop.hasOptedOut(contact))
                    continue;
                messages.Add(new SMS.sms
                {
                    accountId = desktop.settings.accountId,
                    dbName = desktop.al.actfwk.CurrentDatabase,
                    dbUsername = desktop.al.actfwk.CurrentUser.Name,
                    dbUserId = desktop.al.actfwk.CurrentUser.ID,
                    contactId = contact.ID.ToString(),
                    contactName = contact.FullName,
                    contactCompany = contact.Company,
                    phoneNumber = SMS.PrinoLioDesktop.FormatPhoneNumber(number),
                    message = desktop.mailMerge.MergeText(TemplateText ?? txtMessage.Text, contact, null, null, null, currentactivity, null, null, null, null)
                });
            }
            return messages;
        }
    }
}
