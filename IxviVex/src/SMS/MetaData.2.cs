using System;

namespace IxviVex.SMS
{
    /// <summary>
    /// Property names are lower camel case; they may need to match keys of a serialized payload, so
    /// renaming one could change the wire format.
    /// </summary>
    public class MetaData
    {
        #region Properties - Public

        /// <summary>
        /// Gets or sets the account id.
        /// </summary>
        /// <value>The account id.</value>
        public Guid? accountId { get; set; }
        public string dbName { get; set; }
        public string dbUser { get; set; }
        /// <summary>
        /// Nullable, so an unset user id stays distinct from Guid.Empty.
        /// </summary>
        public Guid? dbUserId { get; set; }
        public string contactId { get; set; }
        public string contactName { get; set; }
        public string contactCompany { get; set; }
        public string replyEmail { get; set; }
        public string historyId { get; set; }
        /// <summary>
        /// Null means no reply type was set.
        /// </summary>
        public int? replyTypeId { get; set; }

        #endregion

        #region Methods - Public

        /// <summary>
        /// Converts this metadata instance to a string suitable for debug
        /// messages.
        /// </summary>
        public string ToDebugString() => String.Format("accountId=<{0}>", accountId);

        #endregion
    }
}
