// Stand-in for the Act! SDK (Act.UI: the host application, its menus, commands and views), written from the plug-in's callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Act.Framework;
using DevComponents.DotNetBar;

namespace Act.UI
{
    /// <summary>
    /// An application object lets a host drive a plug-in: constructing one sets the static Instance
    /// and builds a dock site holding two buttons. LogOn logs the framework on and then raises
    /// AfterLogon, while LogOff raises BeforeLogoff before logging off. Handlers are kept by URN,
    /// ignoring case; ExecuteCommand takes a registered URN or the caption of any TopMenu control
    /// at any depth whose URN is registered, also reading "&amp;&amp;" as "&amp;", calls that
    /// handler with the URN, and gives false when nothing matches. The e-mail, maintenance and
    /// layout managers do nothing or return empty, false or zero values.
    /// </summary>
    public interface IPlugin
    {
        void OnLoad(ActApplication application);
        void OnUnLoad();
    }

    public delegate void CommandHandler(string urn);

    public interface IView
    {
        string InterfaceDisplayName();
        void RefreshView();
    }

    /// <summary>
    /// The host application. Host use: <c>var app = new ActApplication(new ActFramework()); plugin.OnLoad(app);
    /// app.LogOn("Chris", "", "localhost", "ActDemo"); app.ExecuteCommand(urnOrCaption); app.LogOff(); plugin.OnUnLoad();</c>
    /// The window parts (TopDockSite) are WinForms controls, so under Mono it needs a display (xvfb-run).
    /// </summary>
    public class ActApplication
    {
        readonly Dictionary<string, CommandHandler> commands = new Dictionary<string, CommandHandler>(StringComparer.OrdinalIgnoreCase);
        private DockSite TopDockSite;

        public ActApplication(ActFramework framework)
        {
            ActFramework = framework;
            TopDockSite = new DockSite();
            var bar = new Bar();
            bar.Items.Add(new ButtonItem("btnNewContact", "New Contact") { ImagePosition = eImagePosition.Top });
            bar.Items.Add(new ButtonItem("btnLookup", "Lookup") { ImagePosition = eImagePosition.Top });
            TopDockSite.Controls.Add(bar);
            Instance = this;
        }

        public static ActApplication Instance { get; private set; }
        public ActFramework ActFramework { get; }
        public Explorer Explorer { get; } = new Explorer();
        public ActApplicationState ApplicationState { get; } = new ActApplicationState();
        public IView CurrentView { get; set; } = new HostView("Contact Detail");
        public Email.UIEmailManager UIEmailManager { get; } = new Email.UIEmailManager();
        public UIMaintenanceManager UIMaintenanceManager { get; } = new UIMaintenanceManager();
        public UILayoutDesignerManager UILayoutDesignerManager { get; } = new UILayoutDesignerManager();

        public event EventHandler AfterLogon;
        public event EventHandler BeforeLogoff;
        public event EventHandler AllPluginsLoaded;

        /// <summary>Logs the framework on and raises AfterLogon (the host's logon).</summary>
        public void LogOn(string userName, string password, string host, string databaseName)
        {
            ActFramework.LogOn(userName, password, host, databaseName);
            AfterLogon?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Raises BeforeLogoff, then logs the framework off.</summary>
        public void LogOff()
        {
            BeforeLogoff?.Invoke(this, EventArgs.Empty);
            ActFramework.LogOff();
        }

        public void RaiseAllPluginsLoaded() => AllPluginsLoaded?.Invoke(this, EventArgs.Empty);

        public void RegisterCommand(string urn, CommandHandler handler) => commands[urn] = handler;
        public void RevokeCommand(string urn) => commands.Remove(urn);

        /// <summary>Runs a menu command as a click would: by URN, else by the caption of a menu item. False if none.</summary>
        public bool ExecuteCommand(string urnOrCaption)
        {
            string urn = commands.ContainsKey(urnOrCaption) ? urnOrCaption
                : Explorer.CommandBarCollection["TopMenu"].ControlCollection.All()
                    .FirstOrDefault(c => (string.Equals(c.Text, urnOrCaption, StringComparison.OrdinalIgnoreCase) || string.Equals(c.Text?.Replace("&&", "&"), urnOrCaption, StringComparison.OrdinalIgnoreCase))
                        && c.Command != null && commands.ContainsKey(c.Command))?.Command;
            if (urn == null) return false;
            commands[urn](urn);
            return true;
        }

        public void RefreshView(string viewName)
        {
            if (CurrentView != null && CurrentView.InterfaceDisplayName() == viewName) CurrentView.RefreshView();
        }
    }

    public class ActApplicationState
    {
        public Framework.Groups.Group CurrentGroup { get; set; }
        public Framework.Companies.Company CurrentCompany { get; set; }
        public Framework.Contacts.Contact CurrentContact { get; set; }
        public Framework.Contacts.ContactList CurrentContactList { get; set; }
    }

    class HostView : IView
    {
        readonly string name;
        public HostView(string name) { this.name = name; }
        public string InterfaceDisplayName() => name;
        public void RefreshView() { }
    }

    public class UIMaintenanceManager
    {
        public void LockDatabase() { }
    }

    public class UILayoutDesignerManager
    {
        public Designer.Layout.LayoutFileInfo[] GetAvailableLayouts(LayoutDesigner.LayoutType type) => new Designer.Layout.LayoutFileInfo[0];
        public Designer.Layout.LayoutFileInfo GetCurrentLayout(LayoutDesigner.LayoutType type) => new Designer.Layout.LayoutFileInfo();
        public void SetCurrentLayout(Designer.Layout.LayoutFileInfo layout) { }
    }

    /// <summary>The main window's menus and toolbars.</summary>
    public class Explorer
    {
        public CommandBarCollection CommandBarCollection { get; } = new CommandBarCollection();
    }

    public class CommandBarCollection
    {
        readonly Dictionary<string, CommandBar> bars = new Dictionary<string, CommandBar>(StringComparer.OrdinalIgnoreCase);

        internal CommandBarCollection()
        {
            foreach (var name in new[] { "TopMenu", "CommandBar", "ContactDetailToolbar", "ContactListToolbar", "CompanyDetailToolbar", "CompanyListToolbar",
                "GroupDetailToolbar", "GroupListToolbar", "OpportunityDetailToolbar", "OpportunityListToolbar" })
                bars[name] = new CommandBar(name);
            var menu = bars["TopMenu"].ControlCollection;
            foreach (var m in new[] { "File", "Edit", "View", "Lookup", "Contacts", "Groups", "Companies", "Schedule", "Write", "Reports", "Tools", "Help" })
                menu.Add(new CommandBarButton("&" + m, m, null, "act-ui://com.act/application/menu/" + m.ToLowerInvariant(), null, null, "Application"));
        }

        /// <summary>The named menu bar or toolbar, or null.</summary>
        public CommandBar this[string name] => bars.TryGetValue(name, out var bar) ? bar : null;
    }

    public class CommandBar
    {
        internal CommandBar(string name) { Name = name; }
        public string Name { get; }
        public CommandBarControls ControlCollection { get; } = new CommandBarControls();
        public void SuspendLayout() { }
        public void ResumeLayout() { }
    }

    public class CommandBarControls : IEnumerable
    {
        readonly List<CommandBarControl> items = new List<CommandBarControl>();

        /// <summary>The control with this URN at any depth, or null.</summary>
        public CommandBarControl this[string urn] => All().FirstOrDefault(c => c.Command == urn);

        public void Add(CommandBarControl control) => items.Add(control);
        public void Remove(CommandBarControl control) => items.Remove(control);
        public int Count => items.Count;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        internal IEnumerable<CommandBarControl> All() => items.SelectMany(c => new[] { c }.Concat(c.Descendants()));
    }

    public class CommandBarControl
    {
        public enum ItemDisplayStyle { DefaultStyle, TextOnly, TextAndIcon }
        public enum CommandType { Button, Popup }

        readonly List<CommandBarControl> subItems = new List<CommandBarControl>();
        public bool Enabled { get; set; } = true;
        public bool IsVisible { get; set; } = true;
        public string Text { get; set; }
        public string ToolTip { get; set; }
        public string Command { get; set; }
        public CommandType ControlType { get; set; }
        public CommandBarControl[] SubItems => subItems.ToArray();
        public void AddSubItem(CommandBarControl control) => subItems.Add(control);
        public void AddSubItem(CommandBarControl control, int position) => subItems.Insert(Math.Min(position, subItems.Count), control);
        public void RemoveSubItem(CommandBarControl control) => subItems.Remove(control);
        internal IEnumerable<CommandBarControl> Descendants() => subItems.SelectMany(c => new[] { c }.Concat(c.Descendants()));
    }

    public class CommandBarButton : CommandBarControl
    {
        public CommandBarButton(string text, string toolTip, EventHandler click, string urn, Image image, Image hotImage, string category)
        {
            Text = text; ToolTip = toolTip; Click = click; Command = urn; Image = image; Category = category;
        }

        public CommandBarButton(string text, string toolTip, EventHandler click, string urn, Image image, Image hotImage, ItemDisplayStyle style, bool separatorAbove)
            : this(text, toolTip, click, urn, image, hotImage, (string)null)
        {
            DisplayStyle = style; SeparatorAbove = separatorAbove;
        }

        internal readonly EventHandler Click;
        public Image Image { get; set; }
        public string Category { get; }
        public bool SeparatorAbove { get; }
        public ItemDisplayStyle DisplayStyle { get; set; }
        public bool Checked { get; set; }
    }
}

namespace Act.UI.Core { internal static class NamespaceAnchor { } }
namespace Act.UI.Commands { internal static class NamespaceAnchor { } }
namespace Act.UI.Controls { internal static class NamespaceAnchor { } }
namespace Act.UI.Toolkit { internal static class NamespaceAnchor { } }

namespace Act.UI.Designer.Layout
{
    public class LayoutFileInfo { public string layoutName; }
}

namespace Act.UI.LayoutDesigner
{
    public enum LayoutType { None, Contact, Company, Group, Opportunity }
}

namespace Act.UI.Email
{
    public enum MimeType { Text, TextHTML }
    public class AccountSettings { }

    public class UIEmailManager
    {
        public bool IsSystemsSetup() => false;
        public bool ConfigurationVerification() => false;
    }

    /// <summary>The host's e-mail client; no e-mail system is set up in the stand-in, so nothing is sent.</summary>
    public class EmailConnector
    {
        public static EmailConnector Instance { get; } = new EmailConnector();
        public void Initialize(bool a, bool b) { }
        public int NewDraft(int draft) => 0;
        public void ToAdd(int draft, string address, string name, object contact, string kind) { }
        public void SetSubject(int draft, string subject) { }
        public void SetBody(int draft, bool flag, MimeType type, string body) { }
        public void Send(int draft) { }
        public void OpenDraftWindow(int draft) { }
    }
}
