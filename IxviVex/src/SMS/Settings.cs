/*
 * Holds the user's SMS settings, saved as indented JSON with nulls omitted. Load reads that JSON
 * file; if that fails, it converts legacy XML settings and saves them as JSON, and otherwise it
 * returns defaults with isNew true. The secret property holds an encoded value, which GetSecret
 * and SetSecret decode and encode through EncDec with ek. Callers therefore use those methods
 * instead of the raw property. isActivated and inTrial are computed from key, secret and
 * trialAccount.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace IxviVex.SMS {
    public class Settings {

        /// <summary>
        /// Private, so it is never written to the JSON settings file.
        /// </summary>
        string ek =   "PLACEHOLDER_KEY_0000000000000000";


        // From username in Xml only
        public string key { get; set; }

        public string secret { get; set; }
        // Replaces Password in Xml

        public string GetSecret()
        {
            // Returns "" instead of throwing when the stored value is blank or cannot be decoded.
            try { 
                if (string.IsNullOrWhiteSpace(secret) == false)
                    return EncDec.decodeString(secret, ek);
                else 
                    return "";
            }
            catch { 
                return "";
            }
        }

        public void SetSecret( string newSecret)
        {
            try { 
                // A blank input, or a failure while encoding, leaves secret as "", which also
                // turns isActivated false.
                if (string.IsNullOrWhiteSpace(newSecret) == false)
                    secret = EncDec.encodeString(newSecret, ek);
                else 
                    secret = "";
            }
            catch { 
                secret = "";
            }
        }

        public string emailAddress { get; set; }

        public string location { get; set; }

        public string smsApiUrl { get; set; }

        public Guid? accountId { get; set; } = null;

        public bool? isActivated
        {
            // Tests the encoded secret, so this is true whenever both strings are non-blank, even
            // if decoding would fail. Being get-only, it is written by Save but ignored and
            // recomputed on Load.
            get { return !string.IsNullOrWhiteSpace(this.key) && !string.IsNullOrWhiteSpace(this.secret) ; }
        }

        public bool? inTrial
        {
            // Example: with isTrial true, a key set and a blank secret, this is true, and it turns
            // false once the secret is filled. The key uses IsNullOrEmpty, so a whitespace-only
            // key counts as present here but not in isActivated.
            get { return trialAccount != null && trialAccount.isTrial.GetValueOrDefault() && (string.IsNullOrEmpty(this.key) || string.IsNullOrWhiteSpace(this.secret)) ; }
        }

        public int? maxMessagesPerSend { get; set; } = 500 ;



        public bool? LogOnly { get; set; } = null;

        public bool? DebugMode { get; set; } = null ; 

        public bool? AutoCheck4Replies { get; set; } = false;

        public int? AutoCheck4RepliesWaitMinutes { get; set; } = 5;

        public bool? ReplyLogging { get; set; } = false;

        public bool? EmailReplies { get; set; } = true;

        public bool? IncludeOriginalTextInReply { get; set; } = true;

        public bool? UseActivityTypeTemplates { get; set; }

        public string DefaultActivityTemplate { get; set; }

        public string DefaultTemplate { get; set; }


        public AccountSettings trialAccount { get; set; } = null;


        public void Save(string filename)
        {
            string jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(this, Newtonsoft.Json.Formatting.Indented, new Newtonsoft.Json.JsonSerializerSettings
            {
                NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            });

            // Overwrites any existing file; write errors reach the caller.
            File.WriteAllText(filename,jsonData  );
            
        }

        public bool isNew ()
        {
            // True only when no accountId is set and the email or the location is blank. Any
            // stored accountId makes it false.
            return !this.accountId.HasValue && ( string.IsNullOrWhiteSpace(emailAddress) || string.IsNullOrWhiteSpace(location)) ;
        }

        public static Settings Load(string filename ,  out bool isNew)
        {

            if (File.Exists(filename))
            {
                try
                {
                    string jsonData = File.ReadAllText(filename);
                    isNew = false;
                    // A file that exists but cannot be read or parsed is ignored by the empty
                    // catch, and loading moves on to the XML path.
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<Settings>(jsonData);
                }
                catch {}

            }

            // or the old XML file.

            var ver9p = LegacySettings.LoadXmlConfiguration();
            
            if (ver9p != null)   // then save it as new format.
            {
                // Writes the converted settings straight away, so the next Load finds the JSON
                // file and skips the XML.
                ver9p.Save(filename);
                isNew = false;
                return ver9p;
            }
            else
            {
                isNew = true;
                // Defaults: 500 messages per send, automatic reply checks off with a 5-minute
                // wait, and emailed replies and original text on.
                return new Settings();      // new setup completely.
            }
            
        }

    }
}
