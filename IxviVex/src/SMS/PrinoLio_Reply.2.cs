/*
 * Carries one SMS reply (sender number, text, date, and the IDs of the reply and the message it
 * answers) and marks it as an opt-out when its text matches a phrase shared by all replies.
 */
using System;

namespace IxviVex.SMS
{
    public class PrinoLio_Reply
    {
        public string PhoneNumber;

        public static string OptOutPhrase;

        public DateTime? ReplyDate;

        public string MessageText;

        public string ReplyID;

        public string MessageID;

        public bool MatchFound;

        /// <summary>
        /// Only an exact match ignoring case counts: "cancel" counts, but " CANCEL " does not.
        /// </summary>
        public bool OptOut => !string.IsNullOrWhiteSpace(MessageText) && MessageText.Equals(OptOutPhrase, StringComparison.OrdinalIgnoreCase);

        public PrinoLio_Reply(DateTime date, string phoneNumber, string _Text, string messageId, string replyId, bool matchFound)
        {
            MessageID = messageId;
            ReplyID = replyId;
            ReplyDate = date;
            MessageText = _Text;
            PhoneNumber = phoneNumber;
            MatchFound = matchFound;
        }

        /// <summary>
        /// Sets the default phrase; reassigning the public static field changes OptOut for every
        /// instance.
        /// </summary>
        static PrinoLio_Reply()
        {
            OptOutPhrase = "CANCEL";
        }
    }
}
