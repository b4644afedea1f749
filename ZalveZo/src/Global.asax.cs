namespace ZalveZo
{
    using System;
    using System.Web;
    using Act.Framework;
    using Act.Web.Framework.Core;

    /// <summary>
    /// Starts each session as the Act! Web host does before it shows the page: the session's
    /// framework and session manager, and the licence manager the page reads as Session["BravaVio"].
    /// </summary>
    public class Global : HttpApplication
    {
        protected void Session_Start(object sender, EventArgs e)
        {
            // The stand-in host logs every session on as the administrator of its demo database.
            ActFramework framework = new ActFramework();
            framework.LogOn("Chris", "", "localhost", "ActDemo");
            Session[SessionManager.SessionKey] = new SessionManager(framework);

            // Seats are Act! users of the current database, for a licensed period. The local
            // licensing store cannot hold a trial (README, Hidden strings), so none is allowed.
            Object licensingFramework = framework;
            Session["BravaVio"] = new BravaVio("PrinoLio!", BravaVio.LicensingMode.TimedACTUserLicense, ref licensingFramework, false, TimeSpan.Zero);
        }
    }
}
