/*
 * Drives a license activation wizard for a web page: the first step shows trial or subscription
 * days left, the second takes a license key, and the third lets the user assign licenses to
 * database users before registering. Page_Load pulls the BravaVio object and framework from the
 * session and rebuilds per-request state, event handlers change the shared licensing data, and
 * OnPreRender saves the wizard step to ViewState and the licensing data to Session. CheckSerial
 * must succeed before the user grid and counters hold real data, because the add, delete and
 * finish handlers all read licData.
 */
namespace ZalveZo
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using Act.Web.Framework;
    using ACTWeb = Act.Web.Framework;
    using Act.Web.Framework.Core;
    using Act.Framework.Users;
    using Strings = BravaVioShared.Strings;

    /// <summary>
    /// Page instance fields hold no state between requests; anything that must survive a postback
    /// is saved in OnPreRender and reloaded in Page_Load.
    /// </summary>
    public class Default : ACTWeb.Page
    {
        #region Members

        /// <summary>
        /// Session key for the licensing data, so edits made to its licensed objects on one
        /// postback carry over to the next.
        /// </summary>
        private const String LicensingDataSessionKey = "BravaVio.LicensingData";
        /// <summary>
        /// ViewState key for the name of the step that was active when the page was last rendered;
        /// Wizard1_ActiveStepChanged compares it with the new step.
        /// </summary>
        private const String CurrentWizardStepViewStateKey = "CurrentWizardStep";

        /// <summary>
        /// Taken from Session["BravaVio"] on every load; Page_Load throws if it is missing.
        /// </summary>
        private BravaVio serial;
        private Object framework;
        private String currentWizardStep;
        /// <summary>
        /// Null until CheckSerial gets data for a key; later handlers read and change its licensed
        /// objects list.
        /// </summary>
        private BravaVio.LicensingData licData;
        /// <summary>
        /// Reloaded from the framework on every load rather than saved, so btnAdd_Click looks users
        /// up against the current active-user list.
        /// </summary>
        private List<Act.Framework.Users.User> g_ActiveUsers;

        #endregion

        #region Controls

        protected HtmlForm form1;
        protected ScriptManager ScriptManager1;
        protected UpdatePanel UpdatePanel1;
        protected Wizard Wizard1;
        protected WizardStep stepWelcome;
        protected Label lblWelcome;
        protected Label lblTrialMode;
        protected Label lblDaysLeft;
        protected Label lblPurchaseLink;
        protected HyperLink lnkPurchaseLink;
        protected WizardStep stepEnterSerial;
        protected Label lblLicenseKey;
        protected TextBox tbLicenseKey;
        protected Label lblEnterSerial;
        protected WizardStep stepManageUsers;
        protected Label lblPleaseSpecifyUsers;
        protected Label lblDisplayUsedLicenses;
        protected Label lblUsedLicenses;
        protected Label lblDisplayTotalLicenses;
        protected Label lblTotalLicenses;
        protected Label lblDisplayLicenseExpire;
        protected Label lblLicenseExpire;
        protected Label lblUser;
        protected DropDownList cbUsers;
        protected Button btnAdd;
        protected Button btnDelete;
        protected GridView GridView1;

        #endregion

        #region Events Overriden

        protected override void OnInit(EventArgs e)
        {
        }

        protected override void OnPreRender(EventArgs e)
        {
            // Saves state after every event handler has run, so a step change or list edit made
            // during this request is what gets stored.
            base.OnPreRender(e);

            // Keep the wizard state with this user's session.
            ViewState[CurrentWizardStepViewStateKey] = currentWizardStep;
            Session[LicensingDataSessionKey] = licData;
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Both lookups must succeed on every request, first load or postback; a missing value
            // stops the page with an exception.
            serial = Session["BravaVio"] as BravaVio;
            framework = ((Act.Web.Framework.Core.SessionManager)ACTSessionManager).Framework;

            if (serial == null)
            {
                throw new ArgumentNullException(Strings.Default__aba);
            }

            if (framework == null)
            {
                throw new ArgumentNullException(Strings.Default_Table);
            }

            // On a postback the stored step and licensing data are restored before any wizard,
            // grid or button event reads them.
            if (IsPostBack)
            {
                // Restore the wizard state of this session.
                currentWizardStep = ViewState[CurrentWizardStepViewStateKey] as String;
                licData = Session[LicensingDataSessionKey] as BravaVio.LicensingData;
                g_ActiveUsers = GetActiveUsers();
            }

            // First load only: start on the welcome step, drop any licensing data from an earlier
            // visit and fill the user list.
            if (!IsPostBack)
            {
                // Set the default step.
                currentWizardStep = stepWelcome.Name;
                licData = null;

                // Load string resources.
                LoadStrings();

                g_ActiveUsers = GetActiveUsers();
                cbUsers.Items.Clear();
                g_ActiveUsers.ForEach(AddUserToComboBox);
                cbUsers.SelectedIndex = 0;

                // A licensed install shows its current key and the subscription days left;
                // otherwise the trial label shows and the same message is filled with the trial
                // days left.
                if (serial.IsLicensed())
                {
                    // Reset the licensing key field.
                    tbLicenseKey.Text = serial.Serial;
                    lblTrialMode.Visible = false;

                    // Calculate the days left in the license.
                    lblDaysLeft.Text = String.Format(Strings.ActivationWizardForm_ActivationWizard_Load_You_have__0__days_left_in_your_subscription_,
                                                    serial.LicenseDaysLeft);
                }
                else
                {
                    lblTrialMode.Visible = true;

                    // Calculate the days left in the trial.
                    lblDaysLeft.Text = String.Format(Strings.ActivationWizardForm_ActivationWizard_Load_You_have__0__days_left_in_your_subscription_,
                                                    serial.TrialDaysLeft);
                }
            }
        }

        private List<Act.Framework.Users.User> GetActiveUsers()
        {
            return ((Act.Web.Framework.Core.SessionManager)ACTSessionManager).Framework.Users.ActiveUsers.ToList();
        }

        private void LoadStrings()
        {
            // Set the title with the product name.
            this.Title = String.Format(Strings.ActivationWizard_ActivationWizard_Load__0__Activation,
                                            serial.ProductName);

            // Set the 'welcome' message text.
            lblWelcome.Text = String.Format(Strings.ActivationWizardForm_ActivationWizard_Load_Welcome_to_the__0__activation_wizard_,
                                            serial.ProductName);

            lblPurchaseLink.Text = Strings.ActivationWizardForm_ActivationWizard_Load_To_purchase_a_new_or_additional_licenses__please_visit_our_web_site_using_the_link_below_;
            lnkPurchaseLink.Text = Strings.About_Link_to_Website;
            lnkPurchaseLink.NavigateUrl = Strings.About_Link_to_Website;

            lblEnterSerial.Text = Strings.Default_LoadStrings_Enter_your_license_key_above__then_click_Next_to_validate_your_key_;
        }

        /// <summary>
        /// Runs after the wizard has moved, so a failed check steps back one index instead of
        /// blocking the move.
        /// </summary>
        protected void Wizard1_ActiveStepChanged(object sender, EventArgs e)
        {
            // If the current wizard step is null, there is nothing to validate.
            if (currentWizardStep == null)
            {
                return;
            }

            // Moving from the serial entry step to the user management step.
            if (Wizard1.ActiveStep == stepManageUsers && currentWizardStep == stepEnterSerial.Name)
            {
                // Only the forward move from key entry into user management is checked; other
                // moves just record the new step.
                if (String.IsNullOrEmpty(tbLicenseKey.Text.Trim()))
                {
                    // No key entered, stay on the serial entry step.
                    Wizard1.ActiveStepIndex--;
                    ShowAlert("Operation Cancelled");
                }
                else if (!CheckSerial())
                {
                    // The key is not valid, stay on the serial entry step.
                    Wizard1.ActiveStepIndex--;
                }
            }

            // Read after any step-back, so a rejected key leaves the stored step as the key entry
            // step.
            currentWizardStep = Wizard1.ActiveStep.Name;
        }

        private void ShowAlert(string text)
        {
            // Escapes quotes and control characters so the text can sit inside the double-quoted
            // string of the alert call.
            string message = HttpUtility.JavaScriptStringEncode(text);
            ScriptManager.RegisterStartupScript(this, this.GetType(), "MyKey", "alert(\"" + message + "\");", true);
        }


        private void AddUserToComboBox(User user)
        {
            // Add the user logon to the combo box;
            cbUsers.Items.Add(user.UserLogOn);
        }

        /// <summary>
        /// Returns true only when licensing data was obtained for the trimmed key and is not null;
        /// on success it also fills the status labels and the user grid.
        /// </summary>
        private bool CheckSerial()
        {
            bool serialUpdated = false;
            DateTimeOffset zero;

            // Get the licensing data for this serial number..
            try
            {
                licData = serial.GetLicensingDataForSerial(tbLicenseKey.Text.Trim());
                serialUpdated = true;
            }
            catch (Exception ex)
            {
                // The upper-cased exception message picks the alert: a match with the resource
                // string gives the invalid-key message, anything else shows the raw error after
                // the formatted prefix.
                if (ex.Message.ToUpper().Contains(Strings.ActivationWizardForm_CheckSerial_))
                {
                    ShowAlert(String.Format(Strings.ActivationWizardForm_CheckSerial_The_license_key__0__appears_to_be_invalid__Please_try_again_, tbLicenseKey.Text));
                }
                else
                {
                    ShowAlert(String.Format(Strings.ActivationWizardForm_CheckSerial_, tbLicenseKey.Text) + ex.Message);
                }

                serialUpdated = false;
            }

            if (!serialUpdated)
            {
                return serialUpdated;
            }

            // Exit the wizard if a valid serial number was not found.
            if (licData == null)
            {
                ShowAlert(String.Format(Strings.ActivationWizardForm_CheckSerial_The_license_key__0__appears_to_be_invalid__Please_try_again_, tbLicenseKey.Text));
                serialUpdated = false;
                return serialUpdated;
            }

            // It's a renewal code.
            if (licData.Type == BravaVio.LicensingMode.Renewal)
            {
                // Apply the renewal code so that we receive a licensed response to the serial number.
                if (serial.ApplyRenewalCode(tbLicenseKey.Text.Trim()))
                {
                    serial.RefreshLicensingData(true);
                    licData = serial.GetLicensingData();
                }
            }

            // Reset an uninitialized install date.
            zero = licData.InstallDate;
            // A year of 1900 is treated as an unset date and replaced with the current time.
            if (zero.Year == 1900)
            {
                licData.InstallDate = DateTime.Now;
            }

            // Reset an uninitialized last verification date.
            zero = licData.LastVerificationDate;
            if (zero.Year == 1900)
            {
                licData.LastVerificationDate = DateTime.Now;
            }

            UpdateStatus();
            RefreshAllowedUsers();
            return serialUpdated;
        }

        /// <summary>
        /// Despite its name, returns the licenses still free: NumberOfLicenses minus every licensed
        /// object not marked ForceDisable. Example: 5 licenses and 3 objects, one disabled, gives 5
        /// - 2 = 3. The result goes negative if active objects outnumber licenses.
        /// </summary>
        private int CalculateUsedLicenses()
        {
            int count;
            int listIndex;

            // Start with the total number of licenses.
            BravaVio.LicensingData licenseData = licData;
            count = licenseData.NumberOfLicenses;

            // Loop through the licensed objects.
            for (listIndex = 0; listIndex <= licenseData.LicensedObjects.Count - 1; listIndex++)
            {
                // Skip disabled objects.
                if (licenseData.LicensedObjects[listIndex].ForceDisable) continue;

                // Decrement the count.
                count -= 1;
            }

            // Return.
            return count;
        }

        /// <summary>
        /// Needs non-null licData. Used is total minus free, that is the count of active objects:
        /// with 5 total and 3 free the label shows 2.
        /// </summary>
        private void UpdateStatus()
        {
            // Set the usage label.
            lblTotalLicenses.Text = licData.NumberOfLicenses.ToString();
            // Shows only the Days part of LicenseDuration followed by the localized word for days.
            lblLicenseExpire.Text = licData.LicenseDuration.Days + " " + Strings.ActivationWizardForm_RefreshAllowedUsers_days;
            lblUsedLicenses.Text = (licData.NumberOfLicenses - CalculateUsedLicenses()).ToString();
        }

        /// <summary>
        /// Rebuilds the grid from licData; row i shows LicensedObjects[i], and btnDelete_Click
        /// relies on that match to remove the right entry.
        /// </summary>
        private void RefreshAllowedUsers()
        {
            DataTable dt = new DataTable();
            int liIndex;
            DataRow dr;

            // Create the columns.
            dt.Columns.Add("userName");
            dt.Columns.Add("userFullName");
            dt.Columns.Add("databaseName").Caption = "Database";

            // With no licensed objects a single blank row is bound so the grid still renders.
            if (licData.LicensedObjects.Count == 0)
            {
                // Add an empty row so that the grid is shown.
                dr = dt.NewRow();
                dr["userName"] = "";
                dr["userFullName"] = "";
                dr["databaseName"] = "";
                dt.Rows.Add(dr);
            }
            else
            {
                // Add rows to the grid.
                for (liIndex = 0; liIndex <= licData.LicensedObjects.Count - 1; liIndex++)
                {
                    // Create a new row.
                    dr = dt.NewRow();
                    dr["userName"] = licData.LicensedObjects[liIndex].Name;
                    // The column named userFullName is filled with the object's ID, not a full
                    // name.
                    dr["userFullName"] = licData.LicensedObjects[liIndex].ID;
                    dr["databaseName"] = licData.LicensedObjects[liIndex].DBName;
                    dt.Rows.Add(dr);
                }
            }

            GridView1.DataSource = dt;
            GridView1.DataBind();
        }


        protected void GridView1_RowCreated(object sender, GridViewRowEventArgs e)
        {
            if (e.Row.RowType == DataControlRowType.DataRow)
            {
                // Clicking anywhere on a data row posts a Select command with that row's index
                // back to the grid, which sets the SelectedIndex used by btnDelete_Click.
                e.Row.Attributes.Add("OnClick", this.ClientScript.GetPostBackEventReference((Control)sender, "Select$" + e.Row.RowIndex));
            }
        }


#pragma warning disable IDE0060 // Remove unused parameter
        protected void OnFinishButtonClick(object sender, WizardNavigationEventArgs e)
#pragma warning restore IDE0060 // Remove unused parameter
        {
            DateTimeOffset zero;
            // Check the license.
            try
            {
                // If licData is null this access throws, and the catch below shows the
                // activation-failed alert and cancels.
                zero = licData.InstallDate;

                // Check the install date for zero (uninitialized).
                if (zero.Year == 1)
                {
                    licData.InstallDate = System.DateTimeOffset.Now;
                }

                // Register the serial.
                if (!serial.RegisterSerial(licData))
                {
                    ShowAlert(Strings.ActivationWizardForm_wizardControl1_FinishClick_The_license_could_not_be_activated_);
                    // Cancelling the finish keeps the wizard on its current step so the user can
                    // retry; on success the startup script closes the browser window.
                    e.Cancel = true;
                }
                else
                {
                    ScriptManager.RegisterStartupScript(this, this.GetType(), "FinishWizard", "window.close()", true);
                }
            }
            catch (Exception ex)
            {
                ShowAlert(Strings.ActivationWizardForm_wizardControl1_FinishClick_The_license_could_not_be_activated_ + Environment.NewLine + Strings.Error_ + ex.Message);
                e.Cancel = true;
            }
        }

        protected void btnDelete_Click(object sender, EventArgs e)
        {
            // Nothing selected.
            if (GridView1.SelectedIndex == -1)
            {
                return;
            }

            // The only row is the empty placeholder row.
            if (GridView1.SelectedIndex == 0 && licData.LicensedObjects.Count == 0)
            {
                return;
            }

            // Remove the row from the licensed objects
            licData.LicensedObjects.RemoveAt(GridView1.SelectedIndex);

            // Update the critical numbers
            UpdateStatus();

            // Refresh the users.
            RefreshAllowedUsers();
        }

        protected void btnAdd_Click(object sender, EventArgs e)
        {
            // Finds the chosen logon in the active-user list reloaded this request; a logon no
            // longer active means no change.
            String sCurrentUser = cbUsers.SelectedValue;
            User user = g_ActiveUsers.FirstOrDefault(x => x.UserLogOn == sCurrentUser);

            if (user == null)
            {
                return;
            }

            // Make sure there is a license left to assign.
            if (CalculateUsedLicenses() <= 0)
            {
                return;
            }

            // Licenses are tied to a logon and the framework's current database together, so one
            // user can hold a license in each database.
            String sDBName = ((Act.Framework.ActFramework)((Act.Web.Framework.Core.SessionManager)ACTSessionManager).Framework).CurrentDatabase;

            // The duplicate check compares logon and database name case-insensitively, so a second
            // entry differing only in letter case is refused with an alert.
            if (licData.LicensedObjects.FirstOrDefault(x => x.Name.ToLower() == user.UserLogOn.ToLower()
                && x.DBName.ToLower() == sDBName.ToLower()) != null)
            {
                ShowAlert(String.Format(Strings.ActivationWizardForm_btnAddUser_Click_The_user__0__has_already_been_activated_for_the_database__1_,
                                        user.UserLogOn, sDBName));
            }
            else
            {
                // The new object is stored with ID and logon from the framework user; it is saved
                // to Session with the rest of licData and only registered when the wizard
                // finishes.
                licData.LicensedObjects.Add(new BravaVio.LicensedObject() { DBName = sDBName, ID = user.ID.ToString(), Name = user.UserLogOn, Type = BravaVio.LicensedObjectType.User });

                RefreshAllowedUsers();
                UpdateStatus();
            }
        }

        #endregion
    }
}
