using System;
using Act.UI;

namespace IxviVex.SMS
{
    /// <summary>
    /// Members the other parts call on the desktop object: the host application, the stored SMS
    /// address and small helpers.
    /// </summary>
    partial class PrinoLioDesktop
    {
        public static string ProgramName => Properties.Settings.Default.ProductName;

        /// <summary>
        /// Put in front of the number in a history's "From:" line when the message went to a
        /// user's own mobile.
        /// </summary>
        public string MobileNoPrefix { get; set; } = "Mobile ";

        public bool replyCheckingEnabled { get; set; }

        /// <summary>
        /// The host application of the helper this object was built with, else the running one.
        /// </summary>
        public ActApplication GetActApplication() => (al as ActUI)?.actapp ?? ActApplication.Instance;

        public object actApp => GetActApplication();

        /// <summary>
        /// The SMS gateway address that last validated the account (blank until one has).
        /// </summary>
        public string GetMySMSUrl() => settings?.smsApiUrl;

        public void SetMySMSUrl(string url) => settings.smsApiUrl = url;

        /// <summary>
        /// Nothing in the code says what is counted or refreshed here; it does nothing.
        /// </summary>
        private void autoRefreshRouteCount()
        {
        }

        /// <summary>
        /// After activation: drops the "Get Started" item and shows reply checking as configured.
        /// </summary>
        public void OpenProgram()
        {
            AfterStarting();
            hideShowCheckForReplies();
        }

        public static string getContctMMEmail(string region) => "mailto:" + GetSupportLinks(region).emailSupport;

        private void LogUnHandledException(string message, string comment)
        {
            Logging.WriteError(message + Environment.NewLine + comment);
        }
    }
}
