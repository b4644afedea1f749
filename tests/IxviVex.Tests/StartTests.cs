// The plug-in's load, logon and logoff below the WPF-bound methods of ActPluginMain: what actapp_AfterLogon
// builds (PrinoLioDesktop, the SMS menu, the toolbar button) and what actapp_BeforeLogoff removes.
using System;
using System.IO;
using System.Linq;
using Act.Framework;
using Act.UI;
using DevComponents.DotNetBar;
using IxviVex;
using IxviVex.SMS;
using Xunit;

/// <summary>
/// Each test works on its own copy of the data file in a new temp folder, logged on as Chris, and
/// Dispose deletes that folder with everything the test wrote.
/// </summary>
public class StartTests : IDisposable
{
    /// <summary>
    /// The "N" format gives 32 hex digits without hyphens, so each instance gets a folder name of
    /// its own.
    /// </summary>
    readonly string folder = Path.Combine(Path.GetTempPath(), "ixvivex-" + Guid.NewGuid().ToString("N"));
    readonly ActApplication app;

    public StartTests()
    {
        // A copy of the stand-in's data file: a fresh database with its own workgroup folder.
        Directory.CreateDirectory(folder);
        string data = Path.Combine(folder, "ActData.xml");
        // The copy keeps writes, such as Settings.xml, out of the shared file that
        // ActFramework.DataFile names.
        File.Copy(ActFramework.DataFile, data);
        ActFramework fw = new ActFramework();
        fw.LogOn(data, "Chris", "");
        app = new ActApplication(fw);
    }

    public void Dispose() => Directory.Delete(folder, true);

    /// <summary>
    /// Both desktop tests build their desktop with this same provider.
    /// </summary>
    static SMSProvider Provider() => new SMSProvider("MessageMedia", null, true, "https://hub.messagemedia.com/register/act");

    [Fact]
    public void Logon_CreatesTheDesktop_WithItsSettingsAndHistoryTypes()
    {
        ActUI ui = new ActUI(app);
        ui.Activities.newCustomActivityType("SMS", new[] { "SMS Sent", "SMS Reply", "SMS Alert", "SMS Error" });
        Settings saved = new Settings { key = "KEY1", location = "Australia" };
        // The desktop reads Settings.xml from the database path when it is constructed, so the key
        // and location saved here show up in desktop.settings.
        saved.Save(ui.databasepath + "Settings.xml");

        PrinoLioDesktop desktop = new PrinoLioDesktop(new ActUI(app), Provider());

        // The constructor registers itself as the static instance that the forms use.
        Assert.Same(desktop, PrinoLioDesktop.instance);
        Assert.Equal("KEY1", desktop.settings.key);
        Assert.Equal("Australia", desktop.settings.location);
        Assert.True(desktop.isDatabaseInitialised(out string errors), errors);
        Assert.NotNull(desktop.mailMerge);
    }

    [Fact]
    public void Logon_WithoutTheSmsActivityType_ReportsTheDatabaseAsNotInitialised()
    {
        PrinoLioDesktop desktop = new PrinoLioDesktop(new ActUI(app), Provider());

        Assert.False(desktop.isDatabaseInitialised(out string _, true));
    }

    [Fact]
    public void SmsMenu_IsCreatedUnderTheRootUri_RunsItsCommand_AndIsRemoved()
    {
        ActUI ui = new ActUI(app);
        string root = PrinoLioDesktop.mnuRootUri;
        string ran = null;
        ui.CreateMenu(root, "SMS", null, false, null, "Contact", true);
        ui.CreateMenuItem(root + "/SMS", "Send SMS", "Send an SMS message", urn => ran = urn);
        ui.CreateMenuItem(root + "/SMShelp", "Help && Support", "", urn => ran = urn);

        Assert.Equal("SMS", app.Explorer.CommandBarCollection["TopMenu"].ControlCollection[root].Text);
        // The command is found by the item's text, and its callback receives the item's URI.
        Assert.True(app.ExecuteCommand("Send SMS"));
        Assert.Equal(root + "/SMS", ran);

        // Removing the root with null also removes its children: both the root and "/SMS" are
        // gone, and the help command no longer runs.
        ui.RemoveMenuItem(root, null);

        Assert.False(ui.ExistsMenuItem(root));
        Assert.False(ui.ExistsMenuItem(root + "/SMS"));
        Assert.False(app.ExecuteCommand("Help & Support"));
    }

    [Fact]
    public void ToolbarButton_IsAddedWithItsItems_AndRemoved()
    {
        // The first bar of the private TopDockSite field is read by reflection, because that is
        // where the toolbar button is added.
        Bar bar = (Bar)((DockSite)typeof(ActApplication).GetField("TopDockSite", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(app)).Controls[0];
        // The count before the add is both the index the new button lands at and the count
        // expected after removal.
        int before = bar.Items.Count;
        int clicks = 0;
        EventHandler count = (s, e) => clicks++;

        GlobalToolbar.AddToolbar_Button(count, null, null, null);

        ButtonItem button = (ButtonItem)bar.Items[before];
        Assert.Equal("Send SMS", button.Text);
        Assert.Equal(eImagePosition.Top, button.ImagePosition);
        Assert.Equal(3, button.SubItems.Count);
        button.RaiseClick();
        Assert.Equal(1, clicks);

        GlobalToolbar.RemoveToolbar_Button();

        Assert.Equal(before, bar.Items.Count);
    }

    [Fact]
    public void Settings_AreSavedWithTheSecretEncrypted_AndLoadedBack()
    {
        string file = Path.Combine(folder, "settings.json");
        Settings settings = new Settings { key = "KEY1" };
        settings.SetSecret("Secret-1234");

        settings.Save(file);
        Settings loaded = Settings.Load(file, out bool isNew);

        // The file must not contain the plain secret, yet Load must give it back and mark the
        // settings as activated.
        Assert.DoesNotContain("Secret-1234", File.ReadAllText(file));
        Assert.False(isNew);
        Assert.Equal("Secret-1234", loaded.GetSecret());
        Assert.True(loaded.isActivated);
    }
}
