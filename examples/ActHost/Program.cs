// The Act! host's part for the plug-in, and no more: the application and framework logged on to the
// stand-in's data file, the plug-in loaded (OnLoad), logon, one command, logoff, OnUnLoad.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Act.Framework;
using Act.UI;

static class Program
{
    /// <summary>ActHost.exe [command]: a menu URN or caption, "Send SMS" if none is given.</summary>
    static int Main(string[] args)
    {
        string command = args.Length > 0 ? args[0] : "Send SMS";
        Assembly plugins = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IxviVex.dll"));
        Type[] types;
        try { types = plugins.GetTypes(); }
        catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
        Type pluginType = types.First(t => typeof(IPlugin).IsAssignableFrom(t) && !t.IsAbstract);
        IPlugin plugin = (IPlugin)Activator.CreateInstance(pluginType, true);

        ActApplication app = new ActApplication(new ActFramework());
        if (!Step("OnLoad " + pluginType.FullName, () => plugin.OnLoad(app)))
        {
            Console.WriteLine("The plug-in did not load; the host stops here.");
            return 1;
        }
        Step("logon (Chris, " + ActFramework.DataFile + ")", () => app.LogOn("Chris", "", "localhost", "ActDemo"));
        Step("command \"" + command + "\"", () => Console.WriteLine(app.ExecuteCommand(command) ? "  ran" : "  no such command"));
        Step("logoff", () => app.LogOff());
        Step("OnUnLoad", () => plugin.OnUnLoad());
        return 0;
    }

    static bool Step(string name, Action action)
    {
        Console.WriteLine(name);
        try
        {
            action();
            return true;
        }
        catch (Exception ex)
        {
            Console.WriteLine("  " + ex.GetType().FullName + ": " + ex.Message);
            return false;
        }
    }
}
