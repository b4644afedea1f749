using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace IxviVex
{
    /// <summary>
    /// The settings form's start (Get Started, Account Settings or Help &amp; Support page), its
    /// saved settings and account activation.
    /// </summary>
    internal partial class SMSConfigFrm
    {
        private BackgroundWorker activator;
        private bool requires_activation;
        private SMS.regionalSupport supportLinks;
        private SMS.AccountSettings trialAccount;

        public SMSConfigFrm(bool getStarted, bool help)
        {
            InitializeComponent();
            SMS.Settings settings = SMS.PrinoLioDesktop.instance.settings;
            supportLinks = SMS.PrinoLioDesktop.GetSupportLinks(settings.location);
            trialAccount = settings.trialAccount;
            requires_activation = settings.isActivated != true;

            txtMMKey.Text = settings.key;
            txtMMSecret.Text = settings.GetSecret();
            txtEmail.Text = settings.emailAddress;
            cmbLocation.Text = settings.location;
            chkAutoReplies.Checked = settings.AutoCheck4Replies == true;
            numReplyWait.Value = Math.Max(numReplyWait.Minimum, Math.Min(numReplyWait.Maximum, settings.AutoCheck4RepliesWaitMinutes ?? 5));
            chkEmailReplies.Checked = settings.EmailReplies == true;
            chkIncludeOriginal.Checked = settings.IncludeOriginalTextInReply == true;
            txtDefaultTemplate.Text = settings.DefaultTemplate;

            tabConfig.SelectedTab = getStarted ? tabGetStarted : help ? tabHelp : tabAccount;
            if (getStarted)
            {
                SetStepOne();
                SetStepTwo();
                SetStepThree();
            }
        }

        /// <summary>
        /// OK validates the entered account; the worker's completion saves the settings and closes.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e) => ActivateAccount();

        /// <summary>
        /// Copies the form into the settings and writes them (to the given file, else the user's).
        /// </summary>
        private bool? saveSettings(object filename)
        {
            SMS.Settings settings = SMS.PrinoLioDesktop.instance.settings;
            settings.key = txtMMKey.Text;
            settings.SetSecret(txtMMSecret.Text);
            settings.emailAddress = txtEmail.Text;
            settings.location = cmbLocation.Text;
            settings.AutoCheck4Replies = chkAutoReplies.Checked;
            settings.AutoCheck4RepliesWaitMinutes = (int)numReplyWait.Value;
            settings.EmailReplies = chkEmailReplies.Checked;
            settings.IncludeOriginalTextInReply = chkIncludeOriginal.Checked;
            settings.DefaultTemplate = txtDefaultTemplate.Text;
            if (trialAccount != null)
                settings.trialAccount = trialAccount;
            return SMS.PrinoLioDesktop.instance.saveSettings(filename as string);
        }

        /// <summary>
        /// Checks the entered key and secret with the gateway at the SDK's address, which is stored
        /// for sends and reply checks when it answers: "" when they are accepted, else the
        /// login-failure text.
        /// </summary>
        private void activateAccount(SMS.AccountSettings account, out string returnValue)
        {
            returnValue = SMS.PrinoLioDesktop.instance.smsProvider.validateAccount(account.mmKey, account.mmSecret, true, MessageMedia.Messages.Configuration.BaseUri)
                ? "" : LanguageStrings.frmSMSConfig_LoginNotSuccessful;
        }

        /// <summary>
        /// Creates the "SMS" activity type and its results; the default templates it returns fill
        /// only settings that are still empty.
        /// </summary>
        private void InitialiseDatabase()
        {
            SMS.PrinoLioDesktop desktop = SMS.PrinoLioDesktop.instance;
            if (!desktop.InitialiseDatabase(out string defaultTemplate, out string defaultActTemplate, out bool _))
                return;
            if (!String.IsNullOrEmpty(defaultTemplate) && String.IsNullOrEmpty(desktop.settings.DefaultTemplate))
                desktop.settings.DefaultTemplate = defaultTemplate;
            if (!String.IsNullOrEmpty(defaultActTemplate) && String.IsNullOrEmpty(desktop.settings.DefaultActivityTemplate))
                desktop.settings.DefaultActivityTemplate = defaultActTemplate;
        }
    }
}
