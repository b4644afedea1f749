/*
 * Hooks an Act! plug-in into the host's logon cycle so that an SMS menu, a toolbar button group
 * and a shared PrinoLioDesktop exist only while a user is logged on. OnLoad starts logging and
 * subscribes to host events. AfterLogon creates the ActUI wrapper, runs an environment gate,
 * builds the desktop with a MessageMedia provider, then adds menus and toolbar and may start
 * automatic reply checking. The menu and toolbar handlers share the ActUI field and the static
 * desktop, and each settings dialog pauses auto-checking while it is open and restarts it
 * afterwards. BeforeLogoff undoes the session setup, and OnUnLoad drops the host references.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Act.UI;
using Act.UI.Commands;
using Act.Framework;
using Act.Framework.Directory;
using Act.Framework.Editor;
using Act.Framework.Databases;
using System.Windows.Forms;
using System.Threading;
using System.Text.RegularExpressions;
using SMSActPlugin;
using Act.Shared.Licensing;
using System.Configuration;
using MessageBox = System.Windows.MessageBox;

namespace IxviVex
{
    /// <summary>
    /// Plug-in entry point. OnLoad only wires the logon and logoff events; menus, toolbar and the
    /// shared PrinoLioDesktop are built after each logon and torn down before each logoff.
    /// </summary>
    class ActPluginMain : IPlugin
    {
        /// <summary>
        /// Recreated on every logon and set to null on logoff, so handlers can use it only while a
        /// session is open.
        /// </summary>
        private ActUI al;
        private ActFramework actfwk;
        private ActApplication actapp;
        private String ApplicationName = "PrinoLio";
        /// <summary>
        /// Set on every logon. Handlers call both this and SMS.PrinoLioDesktop.instance, so they
        /// assume the two refer to the same object.
        /// </summary>
        internal static SMS.PrinoLioDesktop prinolio { get; set; }
        
        public void OnLoad(ActApplication actApp)
        {
            try
            {
                // Logging is set up before any event is wired. If anything here throws, the
                // message box is shown and the events stay unsubscribed, so the plug-in does
                // nothing for the rest of the run.
                Logging.SetFilename(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\PrinoLio!\\Logs\\SMS4Desktop.log", false, true);
                Logging.StartLogging(null, false, 182);
                this.actfwk = actApp.ActFramework;
                this.actapp = actApp;
                this.al = null;

                // Only the two session events do real work; AllPluginsLoaded is wired to an empty
                // handler.
                actapp.AfterLogon += new EventHandler(actapp_AfterLogon);
                actapp.BeforeLogoff += new EventHandler(actapp_BeforeLogoff);
                actapp.AllPluginsLoaded += new EventHandler(Actapp_AllPluginsLoaded);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + ex.StackTrace, "IxviVex - Error  in OnLoad");
            }
        }
        
        private void Actapp_AllPluginsLoaded(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Ending the log and stopping auto-checking are each wrapped, so a failure in either
        /// cannot stop the menu and toolbar removal that follows.
        /// </summary>
        private void actapp_BeforeLogoff(object sender, EventArgs e)
        {
            try { Logging.EndLogging(); } catch { }
            try {SMS.PrinoLioDesktop.instance.disableAutoCheck4Replies();} catch { }
            // Uses the ActUI instance created in AfterLogon, which is still set at this point
            // because it is cleared only on the last line.
            al.RemoveMenuItem(SMS.PrinoLioDesktop.mnuRootUri, null);
            SMS.GlobalToolbar.RemoveToolbar_Button();
            al = null;
        }

        private void actapp_AfterLogon(object sender, EventArgs e)
        {
            string PrinoLioDebugMode = ConfigurationManager.AppSettings["PrinoLioDebugMode"];

            // ActUI is created before the environment check because isValidEnvironment uses it to
            // look up the plug-in file name.
            this.al = new ActUI(this.actapp);
            // Failing the environment check leaves no menus, toolbar or PrinoLioDesktop for this
            // session.
            if (!isValidEnvironment()) 
                return;
            // Stores the install flag in the static field that isValidEnvironment reads to decide
            // whether to skip its tier and language checks.
            SMS.PrinoLioDesktop.atInstall = IxviVexInstall.isIxviVexInstall(this.al);
            try
            {
                // The desktop must exist before addPrinoLioMenus runs, because that method asks it
                // whether setup has already been started.
                prinolio = new SMS.PrinoLioDesktop(this.al, new SMS.SMSProvider("MessageMedia", null, true, "https://hub.messagemedia.com/register/act"));
                addPrinoLioMenus();
                // Runs after the menu and toolbar items exist, so both can be hidden or shown from
                // the stored key and secret.
                hideShowCheckForReplies();

                // Auto-checking starts only when the account is activated and the user has turned
                // the option on.
                if (SMS.PrinoLioDesktop.instance.settings.isActivated == true && prinolio.settings.AutoCheck4Replies == true)
                    prinolio.enableAutoCheck4Replies(null);

                // For an activated account with no stored SMS URL, the stored credentials are
                // validated with the provider. A failed validation only prompts the user and
                // changes nothing else.
                if (SMS.PrinoLioDesktop.instance.settings.isActivated == true && String.IsNullOrWhiteSpace(SMS.PrinoLioDesktop.instance.GetMySMSUrl()))
                    if (!SMS.PrinoLioDesktop.instance.smsProvider.validateAccount(SMS.PrinoLioDesktop.instance.settings.key, SMS.PrinoLioDesktop.instance.settings.GetSecret(), true, "", SMS.PrinoLioDesktop.instance.GetMySMSRegion()))
                        MessageBox.Show("Please verify your SMS Account credentials via the SMS->Accounting Settings menu item");
                
            }
            catch (Exception ex)
            {
                // Any menu or toolbar items already added before the exception stay in place.
                MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + ex.StackTrace, this.ApplicationName + " - Error in OnLoad");
            }
        }


        /// <summary>
        /// Clears the host references and ends logging. Menus and toolbar are not touched here;
        /// BeforeLogoff removes them.
        /// </summary>
        public void OnUnLoad()
        {
            this.actapp = null;
            this.actfwk = null;
            this.al = null;
            Logging.EndLogging();
        }


        /// <summary>
        /// Returns false to keep this session's SMS features off. The tier and language checks run
        /// only when atInstall is false. A check that throws is ignored, so an unreadable licence
        /// or culture counts as passing. Example: a Standard-tier licence with atInstall false
        /// returns false; with atInstall true, only the legacy file check can fail.
        /// </summary>
        private bool isValidEnvironment()
        {

            // check for Premium version of Act. The SMS plugin does not run on the Act Standard version
            if(!SMS.PrinoLioDesktop.atInstall)
            {
                try
                {
                    if (actfwk.LicenseManager.ProductTier == ProductTier.Standard)
                        return false;
                }
                catch { }

                // check for english ONLY
                try
                {
                    // Any UI culture whose two-letter code is not en, such as fr, fails the check.
                    if (!Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName.Equals("en", StringComparison.CurrentCultureIgnoreCase))
                            return false;
                }
                catch { }
            }
            
            // check legacy install
            try
            {
                // If the legacy plug-in DLL is present in the plug-ins folder, this plug-in stays
                // inactive for the session.
                if (File.Exists(al.getPluginsFileName("IxviVex.PRINOLIO!.dll")))
                    return false;
            }
            catch { }

            return true;
        }

        /// <summary>
        /// A desktop whose settings have a non-blank key and secret gives true, anything else gives
        /// false. The same boolean goes to both the menu call and the toolbar button, where it is
        /// assigned directly to Visible.
        /// </summary>
        private void hideShowCheckForReplies()
        {
            if (SMS.PrinoLioDesktop.instance != null && SMS.PrinoLioDesktop.instance.settings != null && 
                !String.IsNullOrWhiteSpace(SMS.PrinoLioDesktop.instance.settings.key) && !String.IsNullOrWhiteSpace(SMS.PrinoLioDesktop.instance.settings.secret))
            {
                al.HideMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMSreply", true);
                SMS.GlobalToolbar.hideShowCheckForReplies(true);
            }
            else
            {
                al.HideMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMSreply", false);
                SMS.GlobalToolbar.hideShowCheckForReplies(false);
            }
        }

        /// <summary>
        /// Get Started is added only while the desktop reports it has not started. A toolbar
        /// failure is swallowed so the menus survive. A menu failure shows an error only when the
        /// session is interactive.
        /// </summary>
        private void addPrinoLioMenus()
        {
            try
            {
                al.CreateMenu(SMS.PrinoLioDesktop.mnuRootUri, "SMS", null, false, null, "Contact", true);
                if (!SMS.PrinoLioDesktop.instance.isStarted())
                    al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMSGetStarted", "Get Started", "Setup and configure PrinoLio!", mnuGetStarted);
                al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMS", "Send SMS", "Send an SMS message", mnuSendSMS);
                al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMSreply", "Check for Replies", "", mnuCheckForReplies);
                al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMStemplates", "Manage Templates", "", mnuEditTemplates);
                al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMSconfig", "Account Settings", "", mnuPreferences);
                al.CreateMenuItem(SMS.PrinoLioDesktop.mnuRootUri + "/SMShelp", "Help && Support", "", mnuHelp);

                try
                {
                    SMS.GlobalToolbar.AddToolbar_Button(new EventHandler(gtSendSMS), new EventHandler(gtEditTemplates), new EventHandler(gtPreferences), new EventHandler(gtCheckForReplies));
                }
                catch { }
            }
            catch (Exception ex)
            {
                if (Environment.UserInteractive) MessageBox.Show("Error adding menu and toolbar items:\n\n" + ex.Message, "PrinoLio! - addSMSForActMenus", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Goes through several gates in order: the validity check, then database initialisation,
        /// then the account key, and only after those opens SMSform. GetValueOrDefault makes a null
        /// validity result count as invalid.
        /// </summary>
        private void mnuSendSMS(String urn)
        {
            string errorMsg;
            if (!prinolio.checkValidity(out errorMsg).GetValueOrDefault())
            {
                MessageBox.Show(errorMsg, "PrinoLio!", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                return;
            }

            string lcErrMsg;
            bool bResult = prinolio.isDatabaseInitialised(out lcErrMsg, false); // don't log output to this box

            // When the database is not initialised, a remote subscriber database or a user who is
            // neither Administrator nor Manager gets instructions and the method stops. Otherwise
            // the user is asked to initialise, and Cancel also stops.
            if (!bResult)
            {
                if (al.actfwk.ActDatabase.IsSubscriber)
                {
                    MessageBox.Show("PrinoLio! is unable to initialise from a remote database.\n\nPlease have your database administrator run the PrinoLio! Initialise process on the Main Database.\n\nOr open the main database and use the Schedule->Manager->Activity Types... menu item to create the following new Activity Type:\n\nActivity Type Name:\n    SMS\n\nResults:\n    SMS Sent\n    SMS Reply\n    SMS Alert\n    SMS Error", "PrinoLio!", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                    return;
                }
                else if (al.actfwk.CurrentUser.Role != al.actfwk.Roles.Role_Administrator && al.actfwk.CurrentUser.Role != al.actfwk.Roles.Role_Manager)
                {
                    MessageBox.Show("You do not have sufficient permissions to initialise PrinoLio!.\n\nPlease have your database administrator run the PrinoLio! Initialise process on this Database.\n\nOr open the main database and use the Schedule->Manager->Activity Types... menu item to create the following new Activity Type:\n\nActivity Type Name:\n    SMS\n\nResults:\n    SMS Sent\n    SMS Reply\n    SMS Alert\n    SMS Error", "PrinoLio!", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                    return;
                }
                else if (MessageBox.Show("To start sending messages you database requires a 'SMS' Activity Type to be created.\n\nActivity Type:\n    SMS\nResults:\n    SMS Sent\n    SMS Reply\n    SMS Alert\n    SMS Error\n\nAdd the Activity Type now?", "PrinoLio- Initialise Database", System.Windows.MessageBoxButton.OKCancel, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.OK)
                {
                    string defaultActTemplate;
                    string defaultTemplate;
                    bool defaultActTemplateReadonly;

                    // Templates returned by initialisation fill the settings only where no default
                    // is stored yet, so existing choices are kept. If initialisation returns
                    // false, bResult stays false and nothing further happens.
                    if (prinolio.InitialiseDatabase(out defaultTemplate, out defaultActTemplate, out defaultActTemplateReadonly))
                    {
                        if(!String.IsNullOrEmpty(defaultTemplate) && String.IsNullOrEmpty(prinolio.settings.DefaultTemplate))
                            prinolio.settings.DefaultTemplate = defaultTemplate;
                        if (!String.IsNullOrEmpty(defaultActTemplate) && String.IsNullOrEmpty(prinolio.settings.DefaultActivityTemplate))
                            prinolio.settings.DefaultActivityTemplate = defaultActTemplate;
                        bResult = true;
                    }
                }
                else
                    return;
            }

            if (bResult)
            {
                // A user who is not in trial and has no key is sent to Account Settings instead of
                // the send form.
                if (prinolio.settings.inTrial != true && String.IsNullOrWhiteSpace(prinolio.settings.key))
                {
                    mnuPreferences(urn);
                }
                else
                {
                    //refresh the view to clear the text boxes in display
                    if (actapp.CurrentView.InterfaceDisplayName() == "Contact Detail")
                        actapp.CurrentView.RefreshView();

                    SMSform sf = null;
                    // The recipient source comes from the current view's display name. A name
                    // containing Group sends to the current group, one containing Company sends to
                    // the current company, and any other name opens the form with no argument.
                    var somethingSelected = actapp.CurrentView.InterfaceDisplayName();
                    if (somethingSelected.Contains("Group"))
                        sf = new SMSform(actapp.ApplicationState.CurrentGroup);
                    else if (somethingSelected.Contains("Company"))
                        sf = new SMSform(actapp.ApplicationState.CurrentCompany);
                    else
                        sf = new SMSform();
                    
                    if (sf != null && sf.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        // refresh the view to pull in the latest data
                        actapp.RefreshView(actapp.CurrentView.InterfaceDisplayName());
                    }
                }
            }
        }
       
        /// <summary>
        /// None of the handlers reads the urn value; toolbar handlers pass a fixed label only to
        /// match the menu signature.
        /// </summary>
        private void gtSendSMS(Object sender, EventArgs e)
        {
            mnuSendSMS("SendSMS_GlobalToolbar_Click");
        }

        private void mnuCheckForReplies(String urn)
        {
            prinolio.CheckForReplies(false, true);
        }


        private void gtCheckForReplies(Object sender, EventArgs e)
        {
            mnuCheckForReplies("Replies_GlobalToolbar_Click");
        }

        /// <summary>
        /// Auto-checking is paused while the dialog is open. Afterwards it restarts, whatever the
        /// dialog result, if the account is activated and auto-check is on. Reply visibility is
        /// then worked out again, since the key or secret may have changed.
        /// </summary>
        public void mnuPreferences(String urn)
        {
            SMS.PrinoLioDesktop.instance.disableAutoCheck4Replies();
            SMSConfigFrm smsConfigDlg = new SMSConfigFrm(false, false);
            if (smsConfigDlg.ShowDialog() == DialogResult.OK)
            {
            }

            if (SMS.PrinoLioDesktop.instance.settings.isActivated == true)
            {
                if (SMS.PrinoLioDesktop.instance.settings.AutoCheck4Replies == true)
                {
                    SMS.PrinoLioDesktop.instance.enableAutoCheck4Replies();
                }
            }
            hideShowCheckForReplies();
        }

        /// <summary>
        /// Uses the same pause-and-restart pattern as mnuPreferences, but opens the dialog with its
        /// second flag set. Unlike mnuPreferences, it does not update reply visibility.
        /// </summary>
        public void mnuHelp(String urn)
        {
            SMS.PrinoLioDesktop.instance.disableAutoCheck4Replies();
            SMSConfigFrm smsConfigDlg = new SMSConfigFrm(false, true);
            if (smsConfigDlg.ShowDialog() == DialogResult.OK)
            {
            }

            if (SMS.PrinoLioDesktop.instance.settings.isActivated == true)
            {
                if (SMS.PrinoLioDesktop.instance.settings.AutoCheck4Replies == true)
                {
                    SMS.PrinoLioDesktop.instance.enableAutoCheck4Replies();
                }
            }
        }

        /// <summary>
        /// Uses the same pattern with the dialog's first flag set. The Get Started menu item stays
        /// until addPrinoLioMenus checks isStarted again on the next logon.
        /// </summary>
        public void mnuGetStarted(String urn)
        {
            SMS.PrinoLioDesktop.instance.disableAutoCheck4Replies();
            SMSConfigFrm smsConfigDlg = new SMSConfigFrm(true, false);
            if (smsConfigDlg.ShowDialog() == DialogResult.OK)
            {
            }

            if (SMS.PrinoLioDesktop.instance.settings.isActivated == true)
            {
                if (SMS.PrinoLioDesktop.instance.settings.AutoCheck4Replies == true)
                {
                    SMS.PrinoLioDesktop.instance.enableAutoCheck4Replies();
                }
            }
        }

        private void gtPreferences(Object Sender, EventArgs e)
        {
            mnuPreferences("Preferences_GlobalToolbar_Click");
        }

        /// <summary>
        /// Opens the template editor as a modal dialog; its result is ignored.
        /// </summary>
        private void mnuEditTemplates(String urn)
        {
            frmEditTemplate dlg = new frmEditTemplate(this.al);
            dlg.ShowDialog();
        }


        private void gtEditTemplates(Object Sender, EventArgs e)
        {
            mnuEditTemplates("EditTemplates_GlobalToolbar_Click");
        }
    }
}
