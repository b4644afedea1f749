/*
 * Holds one inbound SMS reply: the sender's number, the date, the text, and the reply and message
 * IDs. It also records whether the reply was matched and whether its text is an opt-out.
 */
using System;

namespace IxviVex.SMS
{
    public class PrinoLio_Reply
    {
        public static string OptOutPhrase = "STOP";

        public string PhoneNumber;

        public DateTime? ReplyDate;

        public string MessageText;

        public string ReplyID;

        public string MessageID;

        /// <summary>
        /// True only when the whole text equals OptOutPhrase, ignoring case. "stop" counts, but "
        /// STOP" and "please stop" do not, because nothing is trimmed. Null or blank text returns
        /// false before Equals is reached.
        /// </summary>
        public bool OptOut { get { return (false == string.IsNullOrWhiteSpace(MessageText)) && MessageText.Equals(OptOutPhrase, StringComparison.OrdinalIgnoreCase); } }

        public bool MatchFound = false;

        public PrinoLio_Reply(DateTime date,
                                     string phoneNumber,
                                     string _Text,
                                     string messageId,
                                     string replyId,
                                      bool matchFound)
        {
            MessageID = messageId;

            ReplyID = replyId;

            ReplyDate = date;

            MessageText = _Text;

            PhoneNumber = phoneNumber;

            MatchFound = matchFound;
        }

        public PrinoLio_Reply()
        {

        }
    };
}
