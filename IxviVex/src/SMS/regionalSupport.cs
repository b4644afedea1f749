/*
 * Holds settable support contact strings and derives language availability only from whether the
 * phone fields have text.
 */
namespace IxviVex.SMS
{
    public class regionalSupport
    {

        public string smsSupport { get; set; }
        public string smsFrenchSupport { get; set; }
        public string actSupport { get; set; }
        public string actPhone { get; set; }
        public string actFrenchSupport { get; set; }
        public string actFrenchPhone { get; set; }
        public string mmSupport { get; set; }
        public string mmFrenchSupport { get; set; }
        public string emailSupport { get; set; }
        public string actOnlineHelp { get; set; }
        public string actUserGuideFrench { get; set; }

        /// <summary>
        /// Computed on every read and never null despite the nullable type; the French support
        /// strings don't affect it.
        /// </summary>
        public bool? hasFrench => !string.IsNullOrEmpty(actFrenchPhone);
        /// <summary>
        /// Same rule for English: true only when actPhone is non-empty.
        /// </summary>
        public bool? hasEnglish => !string.IsNullOrEmpty(actPhone);

    }
}
