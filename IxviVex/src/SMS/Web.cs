using System;

namespace IxviVex.SMS
{
    /// <summary>
    /// The messaging account's settings held by the service.
    /// </summary>
    internal static class Web
    {
        /// <summary>
        /// The mail settings of an account stay with the service, which sends the forwarded reply
        /// (SendEmail); locally only the account's id is known, and it is set here.
        /// </summary>
        public static void GetSMTPSettings(AccountSettings account, Guid accountId)
        {
            account.id = accountId;
        }
    }
}
