/*
 * Holds the fixed English texts of the settings form and a message-box helper for showing them.
 * The texts are plain constants. Two of them carry a {0} slot, so they must go through a
 * formatting step before display. ACTBox passes its arguments straight to the Windows Forms
 * message box.
 */
using System.Windows.Forms;

namespace IxviVex
{
    /// <summary>
    /// The texts of the settings form, each taken from its name.
    /// </summary>
    internal static class LanguageStrings
    {
        public const string frmSMSConfig_SMSProgramActivated = "Your SMS account has been activated.";
        public const string frmSMSConfig_LoginNotSuccessful = "Login not successful";
        public const string frmSMSConfig_IncorrectLogin = "The API key or secret is incorrect.";
        public const string frmSMSConfig_ActivationFailed = "Activation failed";
        /// <summary>
        /// The {0} slot takes the failure reason. Shown without formatting, the braces appear
        /// literally.
        /// </summary>
        public const string frmSMSConfig_ActivationFailedWithReason = "Activation failed: {0}";
        public const string frmSMSConfig_ActivationFailure = "Activation failure";
        public const string frmSMSConfig_AlternateQueryAsk = "The database is locked while the SMS opt-out field is added. Continue?";
        public const string frmSMSConfig_AddOptOutMessage = "Add SMS opt-out field";
        public const string frmSMSConfig_OptOutAdded = "The SMS opt-out field has been added.";
        public const string batcv_OptOut_Added = "Opt-out field added";
        public const string frmSMSConfig_ResetLastSendQueryAsk = "The database is locked while the last SMS sent field is added. Continue?";
        public const string frmSMSConfig_ResetLastReceived = "Last SMS received";
        public const string frmSMSConfig_LastSentReset = "The last SMS sent field has been added.";
        public const string batcv_LastSentReset_Added = "Last sent field added";
        public const string frmSMSConfig_ResetLastReceivedQueryAsk = "The database is locked while the last SMS received field is added. Continue?";
        public const string frmSMSConfig_AcceptMessagesFromTime = "Accept messages from time";
        public const string frmSMSConfig_LastReceivedReset = "The last SMS received field has been added.";
        public const string batcv_LastReceivedReset_Added = "Last received field added";
        /// <summary>
        /// The {0} slot takes the number of connected users, as in "3 users are connected".
        /// </summary>
        public const string frm_ConnectedUsers = "{0} users are connected; they must log off first.";
        public const string frm_Success = "Success";
    }

    internal static class QueryResources
    {
        /// <summary>
        /// Ends with a space, so text appended after it stays apart from the colon.
        /// </summary>
        public const string SMS_ACCOUNT_SUMMARY_TEXT = "Your SMS trial account: ";
    }

    /// <summary>
    /// The plug-in's message box.
    /// </summary>
    internal static class ACTBox
    {
        /// <summary>
        /// With only text and caption given, the defaults give an OK button and no icon. The result
        /// reports which button closed the box.
        /// </summary>
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
        {
            return MessageBox.Show(text, caption, buttons, icon);
        }
    }
}
