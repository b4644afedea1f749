/*
 * Holds an account's settings as settable properties. Its nullable flags start as true or false,
 * and the read-only isTrial is computed from mmKey, mmSecret, isNFA and trialExpiry. The class has
 * no other logic, and any field may be left null.
 */
using System;

namespace IxviVex.SMS
{
    public class AccountSettings
    {
        public string error { get; set; }
        public string mmKey { get; set; }
        public string mmSecret { get; set; }

        public string actUrl { get; set; }
        public string actSerial { get; set; }
        public Guid? actUserId { get; set; }
        public string actUser { get; set; }
        public string actPass { get; set; }
        public string actDbName { get; set; }
        public string actServer { get; set; }
        /// <summary>
        /// These initializers only set starting values, and callers can still assign null; isTrial
        /// treats an isNFA of null like false.
        /// </summary>
        public bool? isActive { get; set; } = true;
        public bool? processReplies { get; set; } = true;
        public bool? isNFA { get; set; } = false;
        public bool? isTrialAvailable { get; set; } = false;
        public Guid? id { get; set; }
        public string company { get; set; }
        public string contact { get; set; }
        public string email { get; set; }
        public string phone { get; set; }
        public string location { get; set; }

        public bool? isTrial
        {
            get
            {
                // mmKey counts as blank when it is only whitespace, but mmSecret counts as blank
                // only when null or empty, so mmKey " " with mmSecret "" passes and mmSecret " "
                // does not.
                if (string.IsNullOrWhiteSpace(mmKey) && string.IsNullOrEmpty(mmSecret))
                {
                    if (isNFA == true)
                        return true;
                    // Only presence is tested here; the expiry date is not compared with any time.
                    if (trialExpiry != null)
                        return true;
                }

                return false;
            }
        }
        public DateTime? trialStart { get; set; }
        public DateTime? trialExpiry { get; set; }
        public int? trialCredits { get; set; }

        public string trialStatus { get; set; }
        public string trialToken { get; set; }
        public string trialType { get; set; }
        public string actDbPath { get; set; }
        public string actUserName { get; set; }
    }
}
