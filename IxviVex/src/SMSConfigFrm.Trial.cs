/*
 * Creates an SMS trial account from the configuration form when the validate-email button is
 * clicked. After the form's child controls validate, it builds an AccountSettings from the entered
 * email and location and the current database, user and serial, then awaits
 * PrinoLioDesktop.CreateTrial. On success it stores the returned account in trialAccount, shows
 * its trial status, clears the key fields and calls SetStepThree. Every failure is shown in a
 * message box.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using IxviVex.SMS;

namespace IxviVex
{
  partial class SMSConfigFrm : System.Windows.Forms.Form
  {
    private async void btnValidateEmail_Click(object sender, EventArgs e)
    {
      try
      {
        // Disabling the whole form blocks repeat clicks while the awaited call runs; the finally
        // block re-enables it on every path, including exceptions.
        this.Enabled = false;
        // ValidateChildren runs each child control's Validating handler, and a false result is
        // reported as a bad email address.
        if (this.ValidateChildren())
        {
          string strActSerial = PrinoLioDesktop.instance.al.actfwk.GetAMASerialNumber();

          AccountSettings createTrialAccount = new AccountSettings()
          {
            email = txtEmail.Text,
            actDbName = PrinoLioDesktop.instance.al.actfwk.CurrentDatabase,
            actUser = PrinoLioDesktop.instance.al.actfwk.CurrentUser.UserLogOn,
            actUserId = PrinoLioDesktop.instance.al.actfwk.CurrentUser.ID,
            actSerial = strActSerial,
            location = cmbLocation.Text,
            isActive = true,
            isTrialAvailable = false,
            processReplies = false
          };

          try
          {
            Task<AccountSettings> CreateTrialTask = PrinoLioDesktop.CreateTrial(createTrialAccount);
            AccountSettings newTrialAccount = await CreateTrialTask;

            // Having an id on the returned account marks a new trial; without one, the account's
            // error text is shown instead.
            if (newTrialAccount.id.HasValue == true) //true for new trials
            {
              MessageBox.Show(QueryResources.SMS_ACCOUNT_SUMMARY_TEXT + newTrialAccount.trialStatus, "Create SMS trial account",
                MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
              this.trialAccount = newTrialAccount;

              lblTrialStatus.Text = this.trialAccount.trialStatus;
              lnkTrial.Visible = false;
              lblTrialStatus.Visible = true;
              txtMMSecret.Text = txtMMKey.Text = string.Empty;

              SetStepThree();
            }
            else
            {
              MessageBox.Show("Unable to create a trial account: " + newTrialAccount.error,
                "Create SMS trial account", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
          }
          catch (Exception ex)
          {
            // An HttpRequestException inside an AggregateException is unwrapped so the user sees
            // the network error's own message.
            if (ex is AggregateException && ex.InnerException is HttpRequestException)
              MessageBox.Show("Unable to create a trial account:\n\r" + ex.InnerException.Message, "Create SMS trial account", MessageBoxButtons.OK, MessageBoxIcon.Error);
            else
              MessageBox.Show("Unable to create a trial account:\n\r" + ex.Message, "Create SMS trial account", MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
        }
        else
          MessageBox.Show("Incorrect email address!", "Create SMS trial account", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
      catch (Exception ex)
      {
        // This outer catch covers failures before the request is sent, such as reading the serial
        // number or current user.
        MessageBox.Show("Unable to create a trial account:\n\r" + ex.Message, "Create SMS trial account", MessageBoxButtons.OK, MessageBoxIcon.Error);
      }
      finally
      {
        this.Enabled = true;
      }
    }
  }
}
