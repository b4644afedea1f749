using System.Threading.Tasks;

namespace IxviVex.SMS
{
    /// <summary>
    /// The contact fields the settings form adds: opt-out, last SMS sent, last SMS received.
    /// </summary>
    internal static class OptOut
    {
        public static bool AddOptOut(PrinoLioDesktop desktop) => desktop.enableOptOut();

        public static bool ResetLastSMSSent(PrinoLioDesktop desktop) => desktop.enableLastSent();

        public static bool ResetLastReceivedDateTime(PrinoLioDesktop desktop) => desktop.enableLastReceived();
    }

    internal static class Trial
    {
        /// <summary>
        /// Opens the trial sign-up page for the user's region.
        /// </summary>
        public static Task BeginTrial()
        {
            Applications.OpenWebPage_InDefaultBrowser(PrinoLioDesktop.GetAccountSignUpUrl(PrinoLioDesktop.instance.settings.location));
            return Task.CompletedTask;
        }
    }

    internal static class Update
    {
        /// <summary>
        /// The download address of the update last found (SoftwareUpdate.url).
        /// </summary>
        public static string downloadUrl { get; set; }
    }
}
