/*
 * Checks the key and secret typed into the form against the SMS provider held by the shared
 * desktop instance, and returns the provider's answer.
 */
using System.Windows.Forms;
using Act.Framework.Database;
using Act.Framework.Licensing;
using Act.Framework.LocalSettings.Theme;
using Act.Framework.Users;
using Act.Shared;
using System.Windows;

namespace IxviVex {
    internal partial class SMSConfigFrm : Form {

        /// <summary>
        /// Passes true as the provider's third argument.
        /// </summary>
        private bool validateEnteredAccount() {
            return SMS.PrinoLioDesktop.instance.smsProvider.validateAccount(txtMMKey.Text, txtMMSecret.Text, true);
        }

        /// <summary>
        /// Same check as above, but passes false as the third argument.
        /// </summary>
        private bool validateEnteredAccountWithoutFlag() {
            return SMS.PrinoLioDesktop.instance.smsProvider.validateAccount(txtMMKey.Text, txtMMSecret.Text, false);
        }
    }
}
