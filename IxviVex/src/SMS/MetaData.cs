/*
 * Per-message fields that SMSProvider serializes to JSON and attaches to each outgoing SMS.
 * ExtractMetaData later reads contactId and replyEmail back out of a reply's metadata.
 */
using System;


namespace IxviVex.SMS {
    public class MetaData {

        public Guid? accountId { get; set; }
        
        public string dbName { get; set; }

        public string dbUser { get; set; }

        public Guid? dbUserId { get; set; }

        public string contactId { get; set; }

        public string contactName { get; set; }

        public string contactCompany { get; set; }

        public string replyEmail { get; set; }

        public string historyId { get; set; }

        public int? replyTypeId { get; set; }

        public string ToDebugString()
        {
            // The "d" format writes the Guid as hyphenated hex digits. A null accountId yields
            // just "a:".
            return string.Format ( "a:{0:d}" , accountId   );
        }
    };

}
