/*
 * Event handlers for the SMS configuration form. Link clicks open pages in the default browser,
 * some with URLs chosen from the selected location through SMS.PrinoLioDesktop. SetStepOne,
 * SetStepTwo and SetStepThree each rearrange panels and mark their step done by painting its label
 * black. SetProductDescription reads those three colours to decide when setup is complete. Closing
 * the form unsubscribes the lock handler and clears database locks.
 */
using Microsoft.VisualBasic;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace IxviVex
{
  internal partial class SMSConfigFrm : Form
  {
    private void lnkActSupport_LinkClicked_Fr(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(supportLinks.actFrenchSupport);
    /// <summary>
    /// The sign-up URL comes from the location text currently in cmbLocation, so a different
    /// location can open a different page.
    /// </summary>
    private void lnkNewAccount_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(SMS.PrinoLioDesktop.GetAccountSignUpUrl(cmbLocation.Text));
    private void lnkMMSupport_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(supportLinks.mmSupport);
    private void lnkMMSupport_LinkClicked_Fr(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(supportLinks.mmFrenchSupport);

    /// <summary>
    /// A lock handler still waiting is dropped, so a closed form adds no field on a later lock. Any
    /// exception from RemoveLocks is swallowed so a lock problem never stops the form from closing.
    /// </summary>
    private void SMSConfigFrm_FormClosing(object sender, FormClosingEventArgs e)
    {
      SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock -= Database_AfterDatabaseLock;

      try
      {
        SMS.PrinoLioDesktop.instance.al.actfwk.Database.RemoveLocks();
      }
      catch
      {
      }
    }

    private void btnATCreate_Click(object sender, EventArgs e)
    {
      // Any result other than OK, such as Cancel or closing the box, returns before the database
      // is touched.
      if (MessageBox.Show("Click OK to open your default email client. You may need to configure it first." + Constants.vbCrLf + Constants.vbCrLf +
        "Create a new email message and include your Act! License Code, your Act! Serial Number, your company name" + Constants.vbCrLf + "and your contact details:" + "Due to the [insert relevant to of payment] you requested, we require this final piece of information so we can send your invoice. After that, you can continue with the rest of your installation.","New Request", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) != DialogResult.OK)
        return;

      // The check after initialising passes false, unlike SetStepOne, which passes true; the out
      // message is ignored here and the step display is refreshed only when the check succeeds.
      InitialiseDatabase();
      if (SMS.PrinoLioDesktop.instance.isDatabaseInitialised(out string requiredAddOn, false))
        SetStepOne();
    }

    /// <summary>
    /// The include-original option only shows while replies are emailed; SetStepThree hides it
    /// again for trial accounts.
    /// </summary>
    private void chkEmailReplies_CheckedChanged(object sender, EventArgs e) => chkIncludeOriginal.Visible = chkEmailReplies.Checked;

    /// <summary>
    /// Step one is marked done only when the database check (with true) succeeds; otherwise the OK
    /// and trial buttons are disabled and installation panels are shown instead.
    /// </summary>
    private void SetStepOne()
    {
      if (SMS.PrinoLioDesktop.instance.isDatabaseInitialised(out string str, true))
      {
        floGetStarted.Controls.Add(pnlATCreated);
        btnGSStartTrial.Enabled = true;
        btnOK.Enabled = true;
        lblOne.ForeColor = Color.Black;
      }
      else
      {
        btnOK.Enabled = false;
        btnGSStartTrial.Enabled = false;
        floGetStarted.Controls.Add(pnlATButton);
        floGetStarted.Controls.Add(pnlATPermissions);
        floGetStarted.Controls.Add(pnlCreateAT);
        lblATHeading.Text = "Installation Required";
        floGetStarted.Controls.Add(pnlCreateAT);
        // A non-blank message from the database check replaces the permissions label text.
        if (!string.IsNullOrWhiteSpace(str))
        {
          lblATPermissions.Text = str;
          floAccount.Controls.Add(pnlATButton);
        }
        else
          floGetStarted.Controls.Add(pnlATPermissions);
      }
      SetProductDescription();
    }

    private void SetStepTwo()
    {
      // isActivated is nullable, so both false and null count as not activated; only then is the
      // trial wording shown and step two marked done.
      if (SMS.PrinoLioDesktop.instance.settings.isActivated != true)
      {
        lblDetails.Text = "You currently have one of our free trials." + Constants.vbCrLf +Constants.vbCrLf+ "If you require to start any new installations after 30 days, you will need to purchase a NEW LICENSE CODE.";
        lblTwo.ForeColor = Color.Black;
      }
      SetProductDescription();
    }

    private void SetProductDescription()
    {
      // Completion is carried only by label colour, and no branch here resets the description, so
      // it changes once all three step labels are black.
      if (lblOne.ForeColor == Color.Black && lblTwo.ForeColor == Color.Black && lblThree.ForeColor == Color.Black)
      {
        lblProductDescription.Text = "Contact Management SMS Messaging enhancement for Act!";
        lblProductDescription.TextAlign = ContentAlignment.MiddleLeft;
        lblProductDescription.ForeColor = Color.FromArgb(3, 179, 255);
      }
    }

    private void lnkCreateKeys_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(SMS.PrinoLioDesktop.instance.smsProvider.NewAccountURL);

    /// <summary>
    /// The event args are passed as null, so lnkTrial_LinkClicked must not read e.
    /// </summary>
    private void btnGSStartTrial_Click(object sender, EventArgs e) => lnkTrial_LinkClicked(sender, null);

    private void linkLabel1_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(SMS.PrinoLioDesktop.instance.smsProvider.NewAccountURL);

    private void lnkTerms_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      string url;
      // The first out value is the terms URL and the second the privacy URL; this handler keeps
      // the first.
      SMS.PrinoLioDesktop.GetPrivacyTermsUrl((string)cmbGSLocation.SelectedItem, out url, out string _);

      // Nothing opens when the location yields a blank URL.
      if (string.IsNullOrWhiteSpace(url))
        return;
      Applications.OpenWebPage_InDefaultBrowser(url);
    }

    private void lnkPrivacy_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      string url;
      // The privacy handler keeps the second out value and discards the first.
      SMS.PrinoLioDesktop.GetPrivacyTermsUrl((string)cmbGSLocation.SelectedItem, out string _,out url);

      if (string.IsNullOrWhiteSpace(url))
        return;
      Applications.OpenWebPage_InDefaultBrowser(url);
    }

    private void linkLabel7_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      string url;
      // The French link wins when set and mmSupport is the fallback; with supportLinks null the
      // URL is empty and the next check returns.
      url = supportLinks == null ? "" : !string.IsNullOrWhiteSpace(supportLinks.mmFrenchSupport) ? supportLinks.mmFrenchSupport : supportLinks.mmSupport;

      if (string.IsNullOrWhiteSpace(url))
        return;
      Applications.OpenWebPage_InDefaultBrowser(url);
    }

    private void cmbLocation_SelectedIndexChanged_1(object sender, EventArgs e)
    {
      // Only these three location strings show the trial panel. Any other value, including null
      // when nothing is selected, shows the contact panel instead; for example "Australia" hides
      // pnlContactMM and shows pnlTrial.
      switch ((string)cmbLocation.SelectedItem)
      {
        case "United States - Utah":
        case "Australia":
        case "United Kingdom":
          pnlContactMM.Visible = false;
          pnlTrial.Visible = true;
          break;
        default:
          pnlContactMM.Visible = true;
          pnlTrial.Visible = false;
          break;
      }
    }

    private void lnkContactMM_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e) => Applications.OpenWebPage_InDefaultBrowser(SMS.PrinoLioDesktop.getContctMMEmail(cmbLocation.Text));

    /// <summary>
    /// This EventArgs overload opens the same location-based sign-up page as the link-label version
    /// above.
    /// </summary>
    private void lnkNewAccount_LinkClicked(object sender, EventArgs e) => Applications.OpenWebPage_InDefaultBrowser(SMS.PrinoLioDesktop.GetAccountSignUpUrl(cmbLocation.Text));

    private void lnkOpenLogs_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
      // Opens the IxviVex folder under the user's roaming AppData in Explorer.
      string str = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\IxviVex";
      // Explorer opens the folder in a maximized, focused window.
      Interaction.Shell("explorer " + str, AppWinStyle.MaximizedFocus);
    }

    private void SetStepThree()
    {
      // Either a key or a secret on its own counts as a connected provider account: trial controls
      // and privacy/terms panels are hidden and step three is marked done.
      if (!string.IsNullOrWhiteSpace(SMS.PrinoLioDesktop.instance.settings.key) || !string.IsNullOrWhiteSpace(SMS.PrinoLioDesktop.instance.settings.secret))
      {
        lnkTrial.Visible = false;
        lblTrialStatus.Visible = true;
        lblTrialStatus.Text = "No payment details required";
        lblMinutes.Text = "Messages are charged to your own account";
        lblRepliesPaid.Visible = false;
        lblRepliesTrials.Visible = false;
        floAccount.Controls.Add(pnlTrialButton);
        btnGSStartTrial.Visible = false;
        floAccount.Controls.Add(pnlInTrialDescription);
        floAccount.Controls.Add(pnlCreateTrialDescription);
        lblGSTrialStatus.Text = "Account connected";
        pnlGSPrivaycTerms.Visible = false;
        pnlPrivacyTerms.Visible = false;
        lblThree.ForeColor = Color.Black;
      }
      else if (trialAccount != null && trialAccount.isTrial.GetValueOrDefault())
      {
        // A trial counts only when isTrial is true, since null reads as false. A null expiry shows
        // the default DateTime as a long date. Reply options are forced on and locked for the
        // trial.
        lnkTrial.Enabled = false;
        floGetStarted.Controls.Remove(pnlTrialButton);
        lblGSTrialStatus.Text = lblTrialStatus.Text = trialAccount.trialExpiry.GetValueOrDefault().ToLongDateString();
        pnlInTrialDescription.Visible = true;
        // The in-trial panel is added only when it has no parent yet.
        if (pnlInTrialDescription.Parent == null)
          floGetStarted.Controls.Add(pnlInTrialDescription);
        floGetStarted.Controls.Add(pnlCreateTrialDescription);
        lblTrialReplies.Text = "Replies are emailed to you during the trial";
        chkAutoReplies.Checked = true;
        chkAutoReplies.Enabled = false;
        chkEmailReplies.Checked = true;
        chkEmailReplies.Enabled = false;
        chkIncludeOriginal.Visible = false;
        numReplyWait.Enabled = false;
        lblThree.ForeColor = Color.Black;
      }
      else
      {
        // With neither an account nor a trial, lblThree keeps its colour, so step three stays
        // unfinished and the product description is left unchanged.
        lnkTrial.Visible = true;
        lblTrialStatus.Visible = false;
        lblGSTrialStatus.Text = "Please add payment information";
        pnlCreateTrialDescription.Visible = true;
        btnGSStartTrial.Visible = true;
        floGetStarted.Controls.Add(pnlInTrialDescription);
      }
      SetProductDescription();
    }
  }
}
