/*
 * Imports the old XML settings file from the user's roaming application data folder into a
 * Settings object. Settings.Load calls it when the JSON file is missing or unreadable, and saves
 * whatever it returns in the new format. The root element's attributes and a fixed set of child
 * elements are mapped onto Settings properties. Unknown elements are ignored, values that fail to
 * parse mostly keep the Settings defaults, and a malformed file is rethrown with its path.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml;

namespace IxviVex.SMS
{
    internal class LegacySettings
    {
        /// <summary>
        /// Shared key that decodePassword passes to EncDec.decodeString for the stored legacy
        /// password; it is separate from the key Settings uses for its own secret.
        /// </summary>
        static string key = "LEGACY_KEY_PLACEHOLDER";

        /// <summary>
        /// Returns null or empty input unchanged; decoded text is trimmed.
        /// </summary>
        static string decodePassword ( string _Encrytped) {
            if (string.IsNullOrEmpty(_Encrytped)) return _Encrytped;
            string decrypted = EncDec.decodeString ( _Encrytped, LegacySettings.key);
            if (string.IsNullOrEmpty(decrypted) == false) decrypted = decrypted.Trim ();
            return decrypted;
        }

        /// <summary>
        /// Returns null only when the file does not exist. An existing file whose root is neither
        /// name, or has no child nodes, still yields a default Settings, so the caller saves it and
        /// treats it as imported.
        /// </summary>
        public static Settings LoadXmlConfiguration()
        {
            
            // Fixed per-user path under the roaming application data folder.
            string xmlFile = string.Format("{0}\\IxviVex\\PrinoLio!\\PrinoLio!.XML", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));

            if (File.Exists(xmlFile) == false)  // no settings file, so use defaults
                return null;

            try
            {
                Settings s = new Settings();

                XmlDocument doc = new XmlDocument();
                // Malformed XML throws here and reaches the outer catch, which rethrows rather
                // than returning defaults.
                doc.Load(xmlFile);
                // SelectSingleNode on the document matches the document element by exact,
                // case-sensitive name, so only these two spellings are recognised.
                XmlNode root = doc.SelectSingleNode("PRINOLIO");
                // Accepts either root element casing.
                if (root == null) // catch typo.
                    root = doc.SelectSingleNode("PrinoLio");


                if (root != null && root.HasChildNodes)
                {
                    try
                    {
                        // A missing attribute throws, which the catch turns into false.
                        string debug = root.Attributes["Debug"].Value;
                        // A missing attribute gives false, but a present unparsable value such as
                        // "yes" skips the assignment and leaves DebugMode at its null default.
                        if (bool.TryParse(debug, out bool v))
                            s.DebugMode = v;
                    }
                    catch { s.DebugMode = false;  }

                    try
                    {
                        string replylog = root.Attributes["RepliesLog"].Value;
                        // ReplyLogging already defaults to false, so a missing or unparsable
                        // attribute ends up false either way.
                        if (bool.TryParse(replylog, out bool v))
                            s.ReplyLogging = v ;
                    }
                    catch { s.ReplyLogging = false; }

                    // Child elements are matched by exact name, and anything unlisted is skipped.
                    // A repeated scalar element overwrites the earlier value, so the last
                    // occurrence wins.
                    foreach (XmlNode child in root.ChildNodes)
                    {

                        switch (child.Name)
                        {
                            case "USERNAME":
                                // Stored as plain text, not decoded like the password.
                                s.key = (child.InnerText);
                                break;
                            // The decoded legacy password is stored through SetSecret, so GetSecret
                            // can decrypt it later.
                            case "PASSWORD":
                                // The password is decoded with the legacy key and then
                                // re-encrypted by SetSecret with the Settings key. An empty
                                // decoded value makes SetSecret store an empty secret, which makes
                                // isActivated false.
                                s.SetSecret(decodePassword(child.InnerText));
                                break;

                            case "ACTIVATION":


                                break;
                            // Presence of the element alone enables log-only mode; its content is
                            // ignored.
                            case "LOGONLY":
                                s.LogOnly = true;
                                break;
                            case "AUTOREPLIES":
                                try
                                {
                                    // A missing Enabled attribute throws and is caught, giving
                                    // false. An unparsable value keeps the false default.
                                    string replies = child.Attributes["Enabled"].Value;
                                    if (bool.TryParse(replies, out bool v))
                                        s.AutoCheck4Replies = v;
                                }
                                catch (Exception) { s.AutoCheck4Replies = false; }

                                if (child.HasChildNodes)
                                {
                                    // Only WAITMINUTES is read. For example "15" sets 15 minutes
                                    // and "abc" sets 5.
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        switch (item.Name)
                                        {
                                            case "WAITMINUTES":
                                                // An unparsable value falls back to 5 minutes.
                                                if (int.TryParse(item.InnerText, out int x))
                                                    s.AutoCheck4RepliesWaitMinutes = x;
                                                else
                                                    s.AutoCheck4RepliesWaitMinutes = 5;
                                                break;
                                            

                                        }

                                    }
                                }
                                break;
                            case "ACTIVITIES":

                                if (child.HasChildNodes)
                                {
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        switch (item.Name)
                                        {
                                            // An unparsable value leaves UseActivityTypeTemplates
                                            // null, because it has no default.
                                            case "USETYPETEMPLATES":
                                                if (bool.TryParse(item.InnerText, out bool t))
                                                    s.UseActivityTypeTemplates = t;
                                                break;

                                            // This nested DEFAULTTEMPLATE sets the activity
                                            // template. The top-level DEFAULTTEMPLATE handled
                                            // below sets the general DefaultTemplate instead.
                                            case "DEFAULTTEMPLATE":
                                                s.DefaultActivityTemplate = item.InnerText;
                                                break;
                                        }
                                    }
                                }
                                break;

                            case "DEFAULTTEMPLATE":
                                // Taken as raw inner text, so an empty element sets an empty
                                // string rather than null.
                                s.DefaultTemplate = child.InnerText;

                                break;

                            case "MAXIMUMMESSAGES":

                                // A blank or invalid value clears the limit rather than keeping
                                // the 500 default.
                                if (string.IsNullOrWhiteSpace(child.InnerText) == false && int.TryParse(child.InnerText, out int max ) == true )
                                    s.maxMessagesPerSend = max;
                                else
                                    s.maxMessagesPerSend = null;
                                break;

                            case "TRIAL":
                                if (child.HasChildNodes)
                                {
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        // Created lazily so an empty TRIAL element leaves
                                        // trialAccount null.
                                        if (s.trialAccount == null)
                                            s.trialAccount = new AccountSettings();
                                        // A repeated TRIAL element reuses the same
                                        // AccountSettings, so later TOKEN, EMAIL or LOCATION
                                        // values overwrite earlier ones.
                                        switch (item.Name)
                                        {
                                            case "TOKEN":
                                                s.trialAccount.trialToken = item.InnerText;
                                                break;
                                            case "EMAIL":
                                                s.trialAccount.email = item.InnerText;
                                                break;
                                            case "LOCATION":
                                                s.trialAccount.location = item.InnerText;
                                                break;

                                        }

                                    }
                                }
                                break;

                            case "EMAIL":

                                if (child.HasChildNodes)
                                {
                                    foreach (XmlNode item in child.ChildNodes)
                                    {
                                        switch (item.Name)
                                        {
                                            case "EMAILREPLIES":
                                                // EmailReplies and IncludeOriginalTextInReply
                                                // default to true, so unparsable text keeps them
                                                // true.
                                                if (bool.TryParse(item.InnerText, out bool er))
                                                    s.EmailReplies = er;
                                                break;

                                            case "INCLUDE_ORIGINAL":
                                                if (bool.TryParse(item.InnerText, out bool io))
                                                    s.IncludeOriginalTextInReply = io;
                                                break;
                                        }

                                    }
                                }

                                break;

                        }

                    }



                    // Forced null so an imported account counts as not activated in the newer
                    // format.
                    s.accountId = null;  // because this indicates this account is from before 10.0 and is not activated. 

                }

                // Reached for every existing, well-formed file, including one whose root did not
                // match and whose properties are all defaults.
                return s;
            }
            catch (Exception ex)
            {
                // Any parse failure is rethrown with the file path, so Load propagates it instead
                // of falling back to defaults.
                throw new Exception("Error reading legacy configuration file: " + xmlFile + "\n" + ex.Message);

            }



        }

    }
}
