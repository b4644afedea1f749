/*
 * Carries the text, dates, phone number and names for an original message and its reply, plus an
 * error message, with no logic of its own.
 */
namespace IxviVex.SMS
{
    public class EmailMessage
    {
        public string to { get; set; }
        public string originalMessage { get; set; }
        public string replyMessage { get; set; }
        public string originalDate { get; set; }
        public string replyDate { get; set; }
        public string replyPhoneNumber { get; set; }
        /// <summary>
        /// Non-nullable, so it starts false.
        /// </summary>
        public bool historyRecorded { get; set; }
        public string replierName { get; set; }
        public string senderName { get; set; }
        public string errorMessage { get; set; }
        public string act2emailadmins { get; set; }
    }
}
