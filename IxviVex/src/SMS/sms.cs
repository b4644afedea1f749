/*
 * Describes one SMS with account and message ids, database and contact details, country and phone
 * number, message text and send status, all as settable properties with no logic.
 */
using System;

namespace IxviVex.SMS
{
    public class sms
    {
        public Guid? accountId { get; set; }
        public Guid? messageId { get; set; }
        public Guid? message_Id { get; set; }
        public string trialToken { get; set; }

        public string dbName { get; set; }
        public string dbUsername { get; set; }
        public Guid? dbUserId { get; set; }
        public string actWebApiToken { get; set; }
        public string contactId { get; set; }
        public string contactName { get; set; }
        public string contactCompany { get; set; }
        public string historyId { get; set; }

        public string countryName { get; set; }
        /// <summary>
        /// An int, so an unset code reads as 0 rather than null like the Guid? ids.
        /// </summary>
        public int countryCode { get; set; }
        public string phoneNumber { get; set; }
        public string message { get; set; }
        public string sendStatus { get; set; }
    }
}
