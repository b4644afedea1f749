/*
 * Reads a settings XML file from a PrinoLio folder under the user's roaming application data and
 * maps it onto a new Settings object, returning null when that file does not exist.
 * LoadXmlConfiguration locates the MySettings node under userSettings, falling back to
 * applicationSettings, reads two Boolean attributes from it, then walks its child elements by name
 * to fill Settings fields and a nested AccountSettings. The secret element is the only value
 * passed through decodePassword, which relies on EncDec and the class's fixed key. Any exception
 * raised while loading or parsing reaches the caller as one Exception that names the file path.
 */
using System;
using System.IO;
using System.Xml;

namespace IxviVex.SMS
{
    class LegacySettings
    {
        /// <summary>
        /// This is the only key decodePassword hands to EncDec.decodeString, so every stored secret
        /// value is read with it.
        /// </summary>
        const string key = "RensaBex";

        /// <summary>
        /// Null or empty input is returned as is without calling the decoder. Otherwise the decoded
        /// text has surrounding whitespace trimmed, and a null or empty decoder result is passed
        /// back unchanged.
        /// </summary>
        static string decodePassword(string _Encrytped)
        {
            if (string.IsNullOrEmpty(_Encrytped)) return _Encrytped;

            var clearText = EncDec.decodeString(_Encrytped, key);

            if (!string.IsNullOrEmpty(clearText))
            {
                clearText = clearText.Trim();
            }

            return clearText;
        }
        public static Settings LoadXmlConfiguration()
        {
            // The folder and file name are joined with a backslash onto the roaming
            // ApplicationData path.
            var configurationPath = string.Format(@"{0}\PrinoLio\configuration.xml", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
            // Callers get null here, which is distinct from the non-null Settings returned when
            // the file exists but holds no usable settings node.
            if (File.Exists(configurationPath) == false)
            {
                return null;
            }

            try
            {
                var returnVal = new Settings();

                var d = new XmlDocument();
                d.Load(configurationPath);
                // User-scoped settings are tried first; the application-scoped path below is only
                // consulted when this finds nothing.
                var root = d.SelectSingleNode("configuration/userSettings/PrinoLio.My.MySettings");

                if (root == null) root = d.SelectSingleNode("configuration/applicationSettings/PrinoLio.My.MySettings");

                // When neither node exists or it has no children, the fresh Settings is returned
                // with only its own defaults, and accountId is not touched.
                if (root != null && root.HasChildNodes)
                {
                    #region LoadGeneralSettings
                    try
                    {
                        // A missing DebugMode attribute makes the indexer return null, so reading
                        // Value throws and the catch sets false. Text that is present but not a
                        // Boolean, such as "yes", leaves the field at whatever Settings starts
                        // with.
                        var debugAttribute = (string)root.Attributes["DebugMode"].Value;

                        var debugMode = false;
                        var IsParsable = Boolean.TryParse(debugAttribute, out debugMode);

                        if (IsParsable)
                        {
                            returnVal.DebugMode = debugMode;
                        }
                    }
                    catch
                    {
                        returnVal.DebugMode = false;
                    }
                    try
                    {
                        // Same handling as DebugMode: missing attribute gives false, unparsable
                        // text leaves the field as it was.
                        var replyLoggingAttribute = (string)root.Attributes["ReplyLogging"].Value;

                        var ReplyLogging = false;
                        var IsParsable = Boolean.TryParse(replyLoggingAttribute, out ReplyLogging);

                        if (IsParsable)
                        {
                            returnVal.ReplyLogging = ReplyLogging;
                        }
                    }
                    catch
                    {
                        returnVal.ReplyLogging = false;
                    }


                    // Element names are matched case-sensitively and unknown names fall to
                    // default. If a section appears twice, the later one overwrites the simple
                    // fields set by the earlier.
                    foreach (XmlNode configurationSection in root.ChildNodes)
                    {
                        switch (configurationSection.Name)
                        {
                            case "secret":
                                returnVal.secret = decodePassword(configurationSection.InnerText);
                                break;
                            case "smsapi_key":
                                returnVal.key = configurationSection.InnerText;
                                break;
                            case "loggingonly":
                                // Presence of the element alone sets LogOnly; its content is never
                                // read.
                                returnVal.LogOnly = true;
                                break;
                            case "autocheck4replies":
                                try
                                {
                                    // The wait_minutes attribute is parsed as a Boolean and that
                                    // result drives AutoCheck4Replies. For example
                                    // wait_minutes="true" turns it on, "10" fails to parse and
                                    // leaves the field unchanged, and an absent attribute throws
                                    // into the catch and sets false.
                                    var autoCheck4Replies = (string)configurationSection.Attributes["wait_minutes"].Value;
                                    var autoPollingMinutes = false;
                                    var IsParsable = Boolean.TryParse(autoCheck4Replies, out autoPollingMinutes);
                                    if (IsParsable)
                                    {
                                        returnVal.AutoCheck4Replies = autoPollingMinutes;
                                    }
                                }
                                catch (Exception)
                                {
                                    returnVal.AutoCheck4Replies = false;
                                }

                                if (configurationSection.HasChildNodes)
                                {
                                    foreach (XmlNode autoCheck4Sub in configurationSection.ChildNodes)
                                    {
                                        switch (autoCheck4Sub.Name)
                                        {
                                            case "waitminutes":
                                                var _waitMinutes = 0;
                                                // Blank or non-integer text falls back to 5 minutes;
                                                // for example "15" gives 15 and "abc" gives 5. If no
                                                // waitminutes child exists, the field is not
                                                // assigned at all.
                                                if (string.IsNullOrWhiteSpace((string)autoCheck4Sub.InnerText) == false && int.TryParse(autoCheck4Sub.InnerText, out _waitMinutes))
                                                {
                                                    returnVal.AutoCheck4RepliesWaitMinutes = _waitMinutes;
                                                }
                                                else
                                                {
                                                    returnVal.AutoCheck4RepliesWaitMinutes = 5;
                                                }


                                                break;
                                        }
                                    }
                                }
                                break;
                            case "replysettings":
                                if (configurationSection.HasChildNodes)
                                {
                                    foreach (XmlNode replySettingsSub in configurationSection.ChildNodes)
                                    {
                                        switch (replySettingsSub.Name)
                                        {
                                            case "emailreplies":
                                                // Both reply flags are only assigned when the text
                                                // parses as a Boolean; anything else keeps the
                                                // previous value.
                                                if (bool.TryParse((string)replySettingsSub.InnerText, out var _emailReplies)) returnVal.EmailReplies = _emailReplies;
                                                break;
                                            case "includeoriginaltextinreply":
                                                if (bool.TryParse((string)replySettingsSub.InnerText, out var _includeOriginalTextInReply)) returnVal.IncludeOriginalTextInReply = _includeOriginalTextInReply;
                                                break;

                                        }

                                    }
                                }


                                break;

                            case "defaultactivitytemplate":
                                if (configurationSection.HasChildNodes)
                                {
                                    foreach (XmlNode activitySettingsSub in configurationSection.ChildNodes)
                                    {
                                        switch (activitySettingsSub.Name)
                                        {
                                            case "useactivitytypetemplates":
                                                // Unparsable text leaves UseActivityTypeTemplates
                                                // unchanged, while the template child below is
                                                // copied verbatim, including an empty string.
                                                if (bool.TryParse((string)activitySettingsSub.InnerText, out var _useactivitytypetemplates)) returnVal.UseActivityTypeTemplates = _useactivitytypetemplates;
                                                break;
                                            case "defaultactivitytemplate":
                                                returnVal.DefaultActivityTemplate = activitySettingsSub.InnerText;
                                                break;
                                        }
                                    }
                                }
                                break;
                            case "defaulttemplate":
                                returnVal.DefaultTemplate = configurationSection.InnerText;
                                break;

                            case "maxmessagespersend":
                                // An integer sets the limit, for example "20" gives 20; empty,
                                // whitespace or non-numeric text such as "ten" clears it to null
                                // rather than keeping a default.
                                if (string.IsNullOrWhiteSpace((string)configurationSection.InnerText) == false && int.TryParse(configurationSection.InnerText, out var _maxMessagesPerSend)) returnVal.maxMessagesPerSend = _maxMessagesPerSend;
                                else returnVal.maxMessagesPerSend = null;
                                break;
                            case "trialaccount":
                                if (configurationSection.HasChildNodes)
                                {
                                    // A new AccountSettings is created for each trialaccount
                                    // section with content, so a repeated section discards fields
                                    // from the earlier one. An empty element leaves trialAccount
                                    // as Settings initialises it.
                                    returnVal.trialAccount = new AccountSettings();

                                    foreach (XmlNode child in configurationSection.ChildNodes)
                                    {
                                        switch (child.Name)
                                        {
                                            case "trialtoken":
                                                returnVal.trialAccount.trialToken = (string)child.InnerText;
                                                break;
                                            case "location":
                                                returnVal.trialAccount.location = (string)child.InnerText;
                                                break;
                                            case "email":
                                                returnVal.trialAccount.email = (string)child.InnerText;
                                                break;

                                        }
                                    }
                                }

                                break;

                            default:
                                break;
                        }
                    }

                    // accountId is cleared after the walk, so no element in the file can set it;
                    // this only happens when a settings node was found.
                    returnVal.accountId = null;
                    #endregion
                }

                return returnVal;
            }
            catch (Exception error)
            {
                // Failures from loading malformed XML or from any uncaught step are rethrown as a
                // plain Exception whose message combines the path and the original message.
                throw new Exception("Unable to open and parse the current configuration file for Act! PrinoLio (" + configurationPath + "). " + error.Message);
            }
        }
    }
}
