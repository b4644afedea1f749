// Drives the plug-in's forms from the tests: a stand-in desktop over a copy of the Act! data file, private
// members called as the designer's wiring calls them, and the modal dialogs they open answered in turn
// (message boxes by button, Mono's file dialogs by typed name).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Act.Framework;
using Act.UI;
using IxviVex;
using IxviVex.SMS;

internal class FormDriver : IDisposable
{
    public readonly string Folder = Path.Combine(Path.GetTempPath(), "ixvivex-" + Guid.NewGuid().ToString("N"));
    public readonly string DataFile;
    public readonly ActApplication App;
    public readonly PrinoLioDesktop Desktop;
    public readonly List<string> Shown = new List<string>();
    readonly Queue<Func<Form, bool>> answers = new Queue<Func<Form, bool>>();
    readonly Timer timer = new Timer { Interval = 50 };

    /// <summary>Chris logged on to a fresh database; its Settings.xml (workgroup) is the settings file.</summary>
    public FormDriver(bool smsActivityType = true, string location = "Australia")
    {
        Directory.CreateDirectory(Folder);
        DataFile = Path.Combine(Folder, "ActData.xml");
        System.IO.File.Copy(ActFramework.DataFile, DataFile);
        App = new ActApplication(ActFramework.Open(DataFile, "Chris"));
        ActUI ui = new ActUI(App);
        if (smsActivityType)
            ui.Activities.newCustomActivityType("SMS", new[] { "SMS Sent", "SMS Reply", "SMS Alert", "SMS Error" });
        new Settings { location = location }.Save(SettingsFile(ui));
        Desktop = new PrinoLioDesktop(ui, new SMSProvider("MessageMedia", null, true, "https://hub.messagemedia.com/register/act"));
    }

    public static string SettingsFile(ActLibrary al) => al.databasepath + "Settings.xml";

    /// <summary>A loopback port free at the time of asking, for a gateway stand-in.</summary>
    public static int FreePort()
    {
        var free = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        free.Start();
        int port = ((System.Net.IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        return port;
    }

    /// <summary>
    /// Account Settings as the user works it: the key and secret typed and OK pressed, with the SDK's address at
    /// the gateway stand-in; returns the message the activation shows. Its save then stops in
    /// PrinoLioDesktop.saveSettings, which names WPF, after the page is copied into the settings, and the form
    /// reports that failure in a second message.
    /// </summary>
    public string ActivateAccount(string gatewayUrl, string key, string secret)
    {
        MessageMedia.Messages.Configuration.BaseUri = gatewayUrl;
        SMSConfigFrm form = new SMSConfigFrm(false, false);
        Fill(form, key, secret);
        int shown = Shown.Count;
        Answer(DialogResult.OK).Answer(DialogResult.OK);
        Click(form, "btnOK_Click");
        DateTime end = DateTime.Now.AddSeconds(20);
        while ((Shown.Count == shown || !form.Enabled) && DateTime.Now < end) Application.DoEvents();
        return Shown[shown];
    }

    /// <summary>The key and secret typed into the settings form.</summary>
    public static void Fill(SMSConfigFrm form, string key, string secret)
    {
        Get<TextBox>(form, "txtMMKey").Text = key;
        Get<TextBox>(form, "txtMMSecret").Text = secret;
    }

    public void Dispose()
    {
        timer.Dispose();
        foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Dispose();
        Directory.Delete(Folder, true);
    }

    public static T Get<T>(object o, string field)
    {
        Type t = o.GetType();
        while (t.GetField(field, BindingFlags.NonPublic | BindingFlags.Instance) == null) t = t.BaseType;
        return (T)t.GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    /// <summary>Calls a private member; an exception it throws comes out unwrapped.</summary>
    public static object Call(object o, string method, params object[] args)
    {
        try { return o.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args); }
        catch (TargetInvocationException e) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
    }

    public static void Click(object form, string handler) => Call(form, handler, form, EventArgs.Empty);

    /// <summary>The next message box is answered with this button (its text is kept in Shown).</summary>
    public FormDriver Answer(DialogResult button) { Enqueue(f => Box(f, button)); return this; }

    /// <summary>The next file dialog gets this name typed and its Open/Save button pressed (null: Cancel).</summary>
    public FormDriver FileName(string name) { Enqueue(f => Dialog(f, name)); return this; }

    void Enqueue(Func<Form, bool> answer)
    {
        if (answers.Count == 0 && !timer.Enabled)
        {
            timer.Tick += (s, e) =>
            {
                Form modal = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                if (modal == null || answers.Count == 0 || !answers.Peek()(modal)) return;
                answers.Dequeue();
            };
            timer.Start();
        }
        answers.Enqueue(answer);
    }

    bool Box(Form f, DialogResult button)
    {
        if (f.GetType().Name != "MessageBoxForm") return false;
        Shown.Add(Get<string>(f, "msgbox_text"));
        f.DialogResult = button;
        return true;
    }

    static bool Dialog(Form f, string name)
    {
        if (f.GetType().Name != "DialogForm") return false;
        FileDialog dialog = (FileDialog)f.GetType().GetField("owner", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
        if (name != null) Get<ComboBox>(dialog, "fileNameComboBox").Text = name;
        Button button = Get<Button>(dialog, name == null ? "cancelButton" : "openSaveButton");
        f.BeginInvoke((Action)button.PerformClick); // after this tick: the click may open a message box
        return true;
    }
}
