// Stand-in for the Act! Web host (Act.Web.Framework): the base page and the session manager a page reads its framework from.
using Act.Framework;

namespace Act.Web.Framework
{
    /// <summary>Base of pages shown inside the web host; the host keeps a session manager in each user's session.</summary>
    public class Page : System.Web.UI.Page
    {
        /// <summary>Read from the session on each use, so it needs nothing from OnInit (which pages may override).</summary>
        public Core.SessionManager ACTSessionManager => (Core.SessionManager)Session[Core.SessionManager.SessionKey];
    }
}

namespace Act.Web.Framework.Core
{
    /// <summary>One per web session: the framework logged on for that session's user.</summary>
    public class SessionManager
    {
        public const string SessionKey = "ACTSessionManager";

        public SessionManager(ActFramework framework) { Framework = framework; }

        public ActFramework Framework { get; }
    }
}
