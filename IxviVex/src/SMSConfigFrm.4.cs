/*
 * Provides the form where a user picks an SMS provider, enters API credentials, checks that the
 * account works and, for one provider, creates a new account from inside the app. The combo box of
 * providers decides which sign-up route the link label takes, while the account check branches on
 * the provider stored in the shared settings object. Credentials flow from the username and
 * password boxes into that settings object before each check or save. The sign-up helper builds a
 * new account record from the personal-info boxes, stores it in the provider settings table and
 * persists it asynchronously.
 */
using System;
using System.Windows.Forms;
using IxviVex.SMS;
using ACTTools;
using System.Configuration;
using System.Resources;
using Newtonsoft.Json;
using Act.UI.Core;
using MessageMedia.Messages.Standard;
using Message = MessageMedia.Messages.Standard.Message;
using System.Drawing;

namespace IxviVex {
  internal partial class SMSConfigFrm: Form {


    #region *** Constructor ***

    public SMSConfigFrm() 
    { // Constructor
      InitializeComponent();
      // Pre-selects the first provider so that the combo box's SelectedItem is set before any link
      // click; setting index 0 throws ArgumentOutOfRangeException if the combo box has no items.
      comboBoxProviders.SelectedIndex = 0;
    }




    /// <summary>
    /// The clicked link is disabled for the duration of the sign-up, including the awaited browser
    /// wait or account creation, so a second click cannot start another one, and it is enabled
    /// again once the switch finishes.
    /// </summary>
    async private void linkLabelSignUp1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) 
    { // signup through plugin
      ((LinkLabel)sender).Enabled = false;

      string url = "";
      switch((string)comboBoxProviders.SelectedItem)
      {
        // Every browser-based provider resolves its own sign-up address from the selected provider
        // name and opens it in a new browser window, waiting on that call before the link is
        // enabled again.
        case PrinoLioDesktop.SMSProviderClickSend:
          {
            url = PrinoLioDesktop.GetAccountSignUpUrl((string)comboBoxProviders.SelectedItem);
            Applications.OpenURL(url, browser: Applications.Browsers.ChromeOpenNew, Wait: true);
            break;
          }
        case PrinoLioDesktop.SMSProviderHttpBulkGateClu:
          {
            url = PrinoLioDesktop.GetAccountSignUpUrl((string)comboBoxProviders.SelectedItem);
            Applications.OpenURL(url, browser: Applications.Browsers.ChromeOpenNew, Wait: true);
            break;
          }
        case PrinoLioDesktop.SMSProviderPortSMS:
          {
            url = PrinoLioDesktop.GetAccountSignUpUrl((string)comboBoxProviders.SelectedItem);
            Applications.OpenURL(url, browser: Applications.Browsers.ChromeOpenNew, Wait: true);
            break;
          }
        case PrinoLioDesktop.SMSProviderSMSSimpleMA:
          {
            url = PrinoLioDesktop.GetAccountSignUpUrl((string)comboBoxProviders.SelectedItem);
            Applications.OpenURL(url, browser: Applications.Browsers.ChromeOpenNew, Wait: true);
            break;
          }
        // This is the only provider whose account is created through the plugin rather than a web
        // page; any failure is shown to the user instead of escaping the event handler.
        case PrinoLioDesktop.SMSProviderMessageMedia:
          {
            try
            {
              // The returned account record is not used here, because the helper stores and saves
              // it itself; when a required field is blank it returns null and nothing else
              // happens.
              await SignUpMessageMedia(
                MMfirstName: this.txtMMfirstName.Text,
                MMsurname: this.txtMMsurname.Text,
                MMcompanyOrganisationName: this.txtMMcompanyOrganisationName.Text,
                MMemail: this.txtMMemail.Text,
                MMpassword: this.txtMMpassword.Text,
                MMcreateApiKeys: Properties.Settings.Default.MMCreateApiKeys);
            }
            catch(Exception ex)
            {
              Core.ShowException(ex);
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderSMSBroadcast:
          {
            url = PrinoLioDesktop.GetAccountSignUpUrl((string)comboBoxProviders.SelectedItem);
            Applications.OpenURL(url, browser: Applications.Browsers.ChromeOpenNew, Wait: true);
            break;
          }
        default:
          {
            // A provider with no branch here throws, naming the current selection.
            throw new ApplicationException($"{comboBoxProviders.SelectedItem}: This SMS-Provider has no Plugin inside for getting an automatic signup.");
          }
      }
      ((LinkLabel)sender).Enabled = true;
    }







    #endregion

    #region Form_Methods

    private void SMSConfigFrm_Load(object sender, EventArgs e) {
      this.CenterToScreen();          // center it
      // Each link becomes clickable from the fourth character of its text onward, for up to 50
      // characters.
      this.linkLabel1.LinkArea = new LinkArea(3, 50); // set link area to usd
      this.linkLabel2.LinkArea = new LinkArea(3, 50); // set link area to usd

      // Session settings are read once into p, and the MessageMedia account number and
      // personal-info boxes are filled from them.
      Properties.Settings p = ACTTools.Session.Settings;
      textBoxUsername.Text                  = settings.key;               // set username
      textBoxPassword.Text                  = settings.secret;            // and password
      label_Account.Text = "no connection";
      label_Account.ForeColor = Color.Red;

      //// MessageMedia Account-Signup
      ////connect to existing Account
      this.numericUpDown_EnterAccountNumber.Value = p.MMAccountnumber;

      ////Create new Account
      this.txtMMfirstName.Text = p.MMPersonalinfo_firstName;
      this.txtMMsurname.Text = p.MMPersonalinfo_surname;
      this.txtMMcompanyOrganisationName.Text = p.MMPersonalinfo_companyOrganisationName;
      this.txtMMemail.Text = p.MMPersonalinfo_email;
      this.txtMMpassword.Text = p.MMpassword;
      this.cbMMcreateApiKeys.Checked = p.MMCreateApiKeys;


      //// langSet (Default)
      this.label_langSet.ForeColor = Color.Black;
      this.label_langSet.TextAlign = ContentAlignment.MiddleCenter;
      // The language-set box is given a fixed value and the control background colour.
      this.textBox_langSet.Text = $@"NEWS";
      this.textBox_langSet.BackColor = SystemColors.Control;

      this.label_Account.Text = "";

      
    }

    private void btnUpdateSettings_Click(object sender, EventArgs e) {
      // update settings
      settings.key             = textBoxUsername.Text;       // set username
      settings.secret          = textBoxPassword.Text;       // and password
      // save away back to a file
      SMSConfig.saveSettings(settings, provider, @"PrinoLioDesktopSettings.xml"); // save the settings away for next time

      usernameOk = false;     // updating settings, so need to check if they are correct next time we try to send
    }

    /// <summary>
    /// The typed credentials are copied into the shared settings before testing, so a successful
    /// check tests exactly what is on screen, and each provider branch then shows or hides its own
    /// panel and the sign-up controls.
    /// </summary>
    async private void checkAccount_Click(object sender, EventArgs e) 
    {
      settings.key = textBoxUsername.Text;    // set username
      settings.secret = textBoxPassword.Text;    // and password


      label_Account.Text = "";

      // This switch uses the provider held in settings, not the combo box selection that the
      // sign-up link uses.
      switch (settings.provider)
      {
        case PrinoLioDesktop.SMSProviderClickSend:
          {
            try
            {
              // Success is judged only by the call returning without an exception, because the
              // returned value is not inspected.
              var test = await PrinoLio.MyApis.ClickSend.MyApi.Test(settings.key, settings.secret);
              label_Account.Text = "connection ok";
              label_Account.ForeColor = Color.Black;
              this.SignUpMessage.Visible = false;
              this.SignUpMessage.Enabled = false;
              this.panelClickSend.Visible = true;
              this.panelClickSend.Enabled = true;
              this.linkLabelSignupClickSend.Visible = true;
              this.linkLabelSignupClickSend.Enabled = true;
            }
            catch (Exception ex)
            {
              label_Account.Text = $"error: {ex.Message}";
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderHttpBulkGateClu:
          {
            bool rc = false;

            try
            {
              // A false flag is raised as an exception, so either failure reaches the error display.
              rc = this.smsProvider.validateAccount(settings.key, settings.secret); ;
              if (rc == false) throw new ApplicationException("account validation failed");
              label_Account.Text = "connection ok";
              label_Account.ForeColor = Color.Black;
              this.SignUpMessage.Visible = false;
              this.SignUpMessage.Enabled = false;
              this.panelClickSend.Visible = false;
              this.panelClickSend.Enabled = false;
              panelHttpBulkGateClu.Visible = true;
              panelHttpBulkGateClu.Enabled = true;
              this.linkLabelSignupClickSend.Visible = false;
              this.linkLabelSignupClickSend.Enabled = false;
            }
            catch (Exception ex)
            {
              label_Account.Text = $"error: {ex.Message}";
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderPortSMS:
          {
            bool rc = false;

            try
            {
              // As with the previous provider, a false result is raised as an exception, so the
              // error text replaces the success display.
              rc = this.smsProvider.validateAccount(settings.key, settings.secret); ;
              if (rc == false) throw new ApplicationException("account validation failed");
              label_Account.Text = $@"connection ok";
              label_Account.ForeColor = Color.Black;
              this.SignUpMessage.Visible = false;
              this.SignUpMessage.Enabled = false;
              this.panelClickSend.Visible = false;
              this.panelClickSend.Enabled = false;
              this.panelPortSMS.Visible = true;
              this.panelPortSMS.Enabled = true;
              this.linkLabelSignupClickSend.Visible = false;
              this.linkLabelSignupClickSend.Enabled = false;
              var acc = this.smsProvider.GetAccount();
            }
            catch (Exception ex)
            {
              label_Account.Text = $@"error: { ex.Message }";
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderSMSSimpleMA:
          {
            bool rc = false;

            try
            {
              // For this provider the validation result is not checked, so only an exception leads
              // to the error text.
              rc = this.smsProvider.validateAccount(settings.key, settings.secret); ;
              label_Account.Text = "connection ok";
              label_Account.ForeColor = Color.Black;
              this.SignUpMessage.Visible = false;
              this.SignUpMessage.Enabled = false;
              this.linkLabelSignupClickSend.Visible = false;
            }
            catch (Exception ex)
            {
              label_Account.Text = $"error: {ex.Message}";
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderMessageMedia:
          {
            settings.key = textBoxUsername.Text;
            settings.secret = textBoxPassword.Text;
            try
            {
              // Fetching the account's mobile number doubles as the connection test, and the
              // number is then displayed next to the stored account number.
              string mobilecheck = await MessageMediaMessageCenter.GetMobileNumberFromAccount(settings);

              label_Account.Text = "connection ok";
              label_Account.ForeColor = Color.Black;
              this.SignUpMessage.Visible = false;
              this.SignUpMessage.Enabled = false;
              this.panelClickSend.Visible = false;
              this.panelClickSend.Enabled = false;
              this.panelPortSMS.Visible = false;
              this.panelPortSMS.Enabled = false;
              this.panelMessageMedia.Visible = true;
              this.panelMessageMedia.Enabled = true;
              this.linkLabelSignupClickSend.Visible = false;
              this.linkLabelSignupClickSend.Enabled = false;
              accountNo.Text = $@"{settings.MMAccountnumber}";
              accountMobileNumber.Text = mobilecheck;
            }
            catch (Exception ex)
            {
              label_Account.Text = $"error: {ex.Message}";
            }
            break;
          }
        case PrinoLioDesktop.SMSProviderSMSBroadcast:
          {
            // Failure is detected from the balance text instead of an exception: text containing
            // "ERROR: " is shown as it is, otherwise a balance of, say, "12.50" shows as
            // "connection ok (12.50)".
            string balanceCheck = await smsProvider.GetBalance(settings.key, settings.secret);
            if (balanceCheck.Contains("ERROR: "))
            {
              label_Account.Text = $"{balanceCheck}";
            }
            else
            {
              label_Account.Text = $"connection ok ({balanceCheck})";
            }
            label_Account.ForeColor = Color.Black;
            this.SignUpMessage.Visible = false;
            this.SignUpMessage.Enabled = false;
            labelProvider.Text = $"{provider}: ";
            this.linkLabelSignupClickSend.Visible = false;
            break;
          }
        default:
          {
            // Any provider without a branch throws, with the combo box selection in the message.
            throw new ApplicationException($"{comboBoxProviders.SelectedItem}: This SMS-Provider is not supported inside this version.");
          }
      }
    }



    #endregion Form_Methods


    #region Helper Methodes

    /// <summary>
    /// Returns the saved account record, or null without any network call when first name, surname,
    /// email or password is blank or whitespace; the company name may be empty.
    /// </summary>
    async private System.Threading.Tasks.Task<AccountSettings> SignUpMessageMedia(
      string MMfirstName, 
      string MMsurname, 
      string MMcompanyOrganisationName, 
      string MMemail, 
      string MMpassword,
      bool MMcreateApiKeys)
    {
      MessageMediaMessageCenter.MyApi.CreateAccountSettings createAccountSettings = new MessageMediaMessageCenter.MyApi.CreateAccountSettings();
      createAccountSettings.firstName = MMfirstName;
      createAccountSettings.surname = MMsurname;
      createAccountSettings.companyOrganisationName = MMcompanyOrganisationName;
      createAccountSettings.email = MMemail;
      createAccountSettings.password = MMpassword;
      if (false == string.IsNullOrWhiteSpace(createAccountSettings.firstName) &&
        false == string.IsNullOrWhiteSpace(createAccountSettings.surname) &&
        false == string.IsNullOrWhiteSpace(createAccountSettings.email) &&
        false == string.IsNullOrWhiteSpace(createAccountSettings.password))
      {
        // The request object is passed by ref, so the call may change it, and the response's
        // message becomes the trial status below.
        var acc = await MessageMediaMessageCenter.CreateUser(ref createAccountSettings);
        AccountSettings accountSettings = new AccountSettings();
        System.Diagnostics.Trace.TraceInformation("{0}", JsonConvert.SerializeObject(acc));
        this.accountNo.Text = accountSettings.MMAccountnumber.ToString();
        // Prefixing "0" lets empty text parse as zero: "" becomes "0", giving 0, while "12345"
        // becomes "012345", giving 12345. The same number goes to both the session settings and
        // the new record.
        ACTTools.Session.Settings.MMAccountnumber = Convert.ToInt64("0" + this.accountNo.Text);
        accountSettings.MMAccountnumber = Convert.ToInt64("0"+this.accountNo.Text);
        // A new record starts a trial with zero free SMS used and the current local time as its
        // start, and it holds no mail list or password.
        accountSettings.tryFreeSMSCount = 0;   // Try Free SMS Count
        accountSettings.trialStatus = acc.message;
        accountSettings.trialStart = DateTime.Now;
        accountSettings.mailList = null;
        accountSettings.password = null;
        // The mobile number is looked up only when an API key is present; otherwise it is stored
        // as an empty string.
        if (settings.key != null)
        {
          accountSettings.mobileNo = await MessageMediaMessageCenter.GetMobileNumberFromAccount(settings);
        }
        else
        {
          accountSettings.mobileNo = string.Empty;
        }
        accountMobileNumber.Text = accountSettings.mobileNo;
        if (MMcreateApiKeys == true)
        {
          // When API key creation is requested, the form's settings are passed by ref together
          // with the new account number, so that call may replace the stored credentials.
          await smsProvider.GetLoginPasswordAccount(ref settings, accountSettings.MMAccountnumber);
        }
        // The record is stored under the current provider, replacing any earlier entry, and then
        // the whole settings set is saved before the record is returned.
        PrinoLioDesktop.ProviderSettings[provider] = accountSettings;
        await PrinoLioDesktop.SaveSettingsAsync(true);
        return accountSettings;
      }
      return null;
    }
    #endregion Helper Methods
  }
}
