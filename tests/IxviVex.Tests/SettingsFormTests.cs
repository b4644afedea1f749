// Get Started, Account Settings, Help & Support: SMSConfigFrm as mnuGetStarted, mnuPreferences and
// mnuHelp open it (below addPrinoLioMenus, which names WPF), over the Act! and SMS gateway stand-ins.
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using IxviVex;
using IxviVex.SMS;
using Xunit;

public class SettingsFormTests : IDisposable
{
    /// <summary>
    /// The gateway is started with this pair, so Activate returns an empty message for it and a
    /// refusal for any other pair.
    /// </summary>
    const string Key = "KEY-7A1", Secret = "S3cret-42";
    /// <summary>
    /// The same port is used both for the gateway and for the SDK's base URI, which is what ties
    /// the form's requests to this gateway.
    /// </summary>
    readonly int gatewayPort = FormDriver.FreePort();
    readonly SmsGateway.GatewayServer gateway = new SmsGateway.GatewayServer();
    /// <summary>
    /// Two tests dispose this driver and replace it with one built with other options, so it is not
    /// readonly. Dispose releases whichever driver is current.
    /// </summary>
    FormDriver run = new FormDriver();

    public SettingsFormTests()
    {
        gateway.Start(gatewayPort, Key, Secret);
        MessageMedia.Messages.Configuration.BaseUri = "http://127.0.0.1:" + gatewayPort;
    }

    /// <summary>
    /// The driver is disposed before the gateway stops.
    /// </summary>
    public void Dispose() { run.Dispose(); gateway.Stop(); }

    /// <summary>
    /// The second slot of args starts as null and is read back after the call, so the callee's
    /// second parameter acts as an out or ref message. The message is "" when the gateway accepts
    /// the pair and frmSMSConfig_LoginNotSuccessful when it refuses.
    /// </summary>
    static string Activate(SMSConfigFrm form, string key, string secret)
    {
        object[] args = { new AccountSettings { mmKey = key, mmSecret = secret }, null };
        FormDriver.Call(form, "activateAccount", args);
        return (string)args[1];
    }

    [Fact]
    public void AccountSettings_ValidatesTheKeyWithTheGateway_AndSavesItWithTheSecretEncrypted()
    {
        SMSConfigFrm form = new SMSConfigFrm(false, false);
        // A form built with both flags false opens on the account tab.
        Assert.Equal("tabAccount", FormDriver.Get<TabControl>(form, "tabConfig").SelectedTab.Name);
        FormDriver.Fill(form, Key, Secret);
        FormDriver.Get<CheckBox>(form, "chkAutoReplies").Checked = true;
        FormDriver.Get<NumericUpDown>(form, "numReplyWait").Value = 12;

        Assert.Equal("", Activate(form, Key, Secret));
        // The form's saveSettings copies the page into the settings, then calls PrinoLioDesktop.saveSettings,
        // which names WPF: under Mono it throws there (StartTests writes and reads the file).
        Assert.Throws<FileNotFoundException>(() => FormDriver.Call(form, "saveSettings", new object[] { null }));

        // The settings checked here are those on run.Desktop. The form's saveSettings filled them
        // before the later call threw.
        Settings saved = run.Desktop.settings;
        Assert.Equal("http://127.0.0.1:" + gatewayPort, run.Desktop.GetMySMSUrl());
        Assert.Equal(Key, saved.key);
        Assert.Equal(Secret, saved.GetSecret());
        Assert.True(saved.AutoCheck4Replies);
        Assert.Equal(12, saved.AutoCheck4RepliesWaitMinutes);
        // This test never sets a location, yet the saved settings read Australia.
        Assert.Equal("Australia", saved.location);
    }

    [Fact]
    public void AccountSettings_WrongSecret_IsRefusedByTheGateway()
    {
        SMSConfigFrm form = new SMSConfigFrm(false, false);

        // Both a wrong secret and an empty key and secret give the same refusal text.
        Assert.Equal(LanguageStrings.frmSMSConfig_LoginNotSuccessful, Activate(form, Key, "wrong"));
        Assert.Equal(LanguageStrings.frmSMSConfig_LoginNotSuccessful, Activate(form, "", ""));
    }

    [Fact]
    public void AccountSettings_CreatesTheOptOutLastSentAndLastReceivedFields_UnderALock()
    {
        SMSConfigFrm form = new SMSConfigFrm(false, false);
        // Two OK answers are queued before each click, one for each dialog the handler shows.
        // After the last-received button, the shown messages include the LastReceivedReset text.
        foreach (string button in new[] { "btnSMSOptOut_Click", "btnLastSent_Click", "btnLastReceived_Click" })
        {
            run.Answer(DialogResult.OK).Answer(DialogResult.OK);
            FormDriver.Click(form, button);
        }

        Assert.True(run.Desktop.optOutEnabled());
        Assert.True(run.Desktop.lastSentEnabled());
        Assert.True(run.Desktop.lastReceivedEnabled());
        Assert.False(FormDriver.Get<Button>(form, "btnSMSOptOut").Enabled);
        // The database lock taken around field creation must be released by the end.
        Assert.False(run.Desktop.al.actDB.isDBLocked);
        Assert.Contains(LanguageStrings.frmSMSConfig_LastReceivedReset, run.Shown);
    }

    [Fact]
    public void AccountSettings_ClosedEarlier_DoesNotAddTheOptOutFieldWhenTheNextFormLocks()
    {
        // A form is shown and closed before the one under test. Three answers are queued, yet the
        // last-sent click must add only its own field and not the opt-out field.
        SMSConfigFrm earlier = new SMSConfigFrm(false, false);
        earlier.Show();
        earlier.Close();
        SMSConfigFrm form = new SMSConfigFrm(false, false);
        run.Answer(DialogResult.OK).Answer(DialogResult.OK).Answer(DialogResult.OK);

        FormDriver.Click(form, "btnLastSent_Click");

        Assert.True(run.Desktop.lastSentEnabled());
        Assert.False(run.Desktop.optOutEnabled());
    }

    [Fact]
    public void AccountSettings_FieldCreation_IsRefusedWhileAnotherUserIsLoggedOn()
    {
        // Opening the data file as a second user makes field creation refuse. The single queued
        // answer dismisses the message, which reports 2 connected users.
        Act.Framework.ActFramework.Open(run.DataFile, "Allison");
        SMSConfigFrm form = new SMSConfigFrm(false, false);
        run.Answer(DialogResult.OK);

        FormDriver.Click(form, "btnSMSOptOut_Click");

        Assert.Contains("2 users are connected", run.Shown[0]);
        Assert.False(run.Desktop.optOutEnabled());
        Assert.True(FormDriver.Get<Button>(form, "btnSMSOptOut").Enabled);
    }

    [Fact]
    public void GetStarted_InstallsTheActivityType_AndTheValidatedAccountMarksSetupStarted()
    {
        // This test needs a desktop without the SMS activity type, so the shared driver is swapped
        // for one built with smsActivityType false.
        run.Dispose();
        run = new FormDriver(smsActivityType: false);
        ActUI ui = new ActUI(run.App);
        string getStarted = PrinoLioDesktop.mnuRootUri + "/SMSGetStarted";
        ui.CreateMenu(PrinoLioDesktop.mnuRootUri, "SMS", null, false, null, "Contact", true);
        ui.CreateMenuItem(getStarted, "Get Started", "Setup and configure PrinoLio!", urn => { });
        string checkForReplies = PrinoLioDesktop.mnuRootUri + "/SMSreply";
        ui.CreateMenuItem(checkForReplies, "Check for Replies", "", urn => { });
        run.Desktop.hideShowCheckForReplies();
        Assert.False(run.App.Explorer.CommandBarCollection["TopMenu"].ControlCollection[checkForReplies].IsVisible);
        // A true first flag opens the Get Started tab. There OK stays disabled until the activity
        // type is installed.
        SMSConfigFrm form = new SMSConfigFrm(true, false);
        Assert.Equal("tabGetStarted", FormDriver.Get<TabControl>(form, "tabConfig").SelectedTab.Name);
        Assert.False(FormDriver.Get<Button>(form, "btnOK").Enabled);
        Assert.Equal("Installation Required", FormDriver.Get<Label>(form, "lblATHeading").Text);

        run.Answer(DialogResult.OK);
        // Installing the activity type makes the database initialised, enables OK and turns the
        // step label black. isStarted stays false until an account is saved.
        FormDriver.Click(form, "btnATCreate_Click");

        Assert.True(run.Desktop.isDatabaseInitialised(out string errors), errors);
        Assert.True(FormDriver.Get<Button>(form, "btnOK").Enabled);
        Assert.Equal(Color.Black, FormDriver.Get<Label>(form, "lblOne").ForeColor);
        Assert.False(run.Desktop.isStarted());

        FormDriver.Fill(form, Key, Secret);
        Assert.Equal("", Activate(form, Key, Secret));
        Assert.Throws<FileNotFoundException>(() => FormDriver.Call(form, "saveSettings", new object[] { null }));
        // Only the validated account saved through the form marks setup as started.
        Assert.True(run.Desktop.isStarted());
        // The completion runs OpenProgram after that save, which under Mono stops in WPF first.
        run.Desktop.OpenProgram();
        // Once setup has started, OpenProgram removes the Get Started item and shows Check for
        // Replies.
        Assert.False(ui.ExistsMenuItem(getStarted));
        Assert.True(run.App.Explorer.CommandBarCollection["TopMenu"].ControlCollection[checkForReplies].IsVisible);
    }

    [Fact]
    public void HelpAndSupport_OpensOnTheHelpPage_AndItsLinksGoThroughApplications()
    {
        run.Dispose();
        run = new FormDriver(location: "uk");
        SMSConfigFrm form = new SMSConfigFrm(false, true);
        Assert.Equal("tabHelp", FormDriver.Get<TabControl>(form, "tabConfig").SelectedTab.Name);

        // Mono starts no URL handler here, so Process.Start ends the link in its own error.
        Win32Exception e = Assert.Throws<Win32Exception>(() => FormDriver.Call(form, "lnkActSupport_LinkClicked", form, null));
        // The stack trace shows that the link went through
        // Applications.OpenWebPage_InDefaultBrowser before Process.Start failed.
        Assert.Contains("Applications.OpenWebPage_InDefaultBrowser", e.StackTrace);
    }
}
