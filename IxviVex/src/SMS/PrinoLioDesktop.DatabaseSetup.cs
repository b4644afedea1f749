/*
 * Makes sure the database has an SMS activity type and its sent, reply, alert and error history
 * types, named from applicationSettings, and keeps them in shared fields for the rest of the
 * class. setHistoryTypes only looks the types up, while createHistoryTypes saves any missing ones.
 * InitialiseDatabase runs the lookup, creates types if it fails, copies SMS*.htm templates into
 * place, then looks them up again. The remaining helpers write the reply email address to a file,
 * name the default country from regional settings, reduce a phone number to digits with or without
 * its country code, and pick an activity template file.
 */
using System;
using System.Linq;
using System.Text;
using Act.Shared;
using System.IO;
using ACT.UC.UM;
using MessageMedia.Messages;
using System.Windows.Forms;
using System.Net.Http;
using MessageMedia.Messages.Models;
using Newtonsoft.Json;
using IxviVex.Windows.Forms.Classes;
using System.Globalization;
using Act.Framework.Phones;
using Act.Framework.Activities;
using Act.Framework.Plugins;
using Act.Framework.Contacts;
using Act.Framework.Licensing;
using Act.Shared.Licensing;
using DevComponents.DotNetBar;

namespace IxviVex.SMS {
	internal partial class PrinoLioDesktop {

        /// <summary>
        /// Adds one line per missing type to the message and returns true only when that message is
        /// empty.
        /// </summary>
        private bool setHistoryTypes(out string errorMessage) {
			var sb = new StringBuilder();

			// When the activity type is missing, no history type is looked up, so the history
			// fields keep whatever values they held before.
			smsActivityType = (Act.Framework.Activities.ActivityType)al.Activities.GetActivityType(applicationSettings.ActivityTypeName);

			if (smsActivityType == null) {
				sb.AppendLine("Activity Type <" + applicationSettings.ActivityTypeName + "> not found");
			} else {
				sentHistoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.SentHistoryTypeName);
				if (sentHistoryType == null) sb.AppendLine("History Type <" + applicationSettings.SentHistoryTypeName + "> not found");

				replyHitoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.ReplyHistoryType);
				if (replyHitoryType == null) sb.AppendLine("History Type <" + applicationSettings.ReplyHistoryType + "> not found");

				alertHistoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.AlertHistoryType);
				if (alertHistoryType == null) sb.AppendLine("History Type <" + applicationSettings.AlertHistoryType + "> not found");

				// A failed lookup of the error type is swallowed and never reported, so the result
				// depends only on the sent, reply and alert types.
				try
				{
					errorHistoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.ErrorHistoryType);
				}
				catch
				{
				}
			}

			errorMessage = sb.ToString();

			return string.IsNullOrWhiteSpace(errorMessage);
        }

		/// <summary>
		/// Adds history types without dropping existing ones, because the save receives the full
		/// list of current types plus the new ones.
		/// </summary>
		private void createHistoryTypes() {
			smsActivityType = (Act.Framework.Activities.ActivityType)al.Activities.GetActivityType(applicationSettings.ActivityTypeName);

			if (smsActivityType == null) {
				// A new activity type is created with all four history type names and then read
				// back, so the lookups below can work on it.
				al.Activities.newCustomActivityType(applicationSettings.ActivityTypeName, new string[] { applicationSettings.SentHistoryTypeName, applicationSettings.ReplyHistoryType, applicationSettings.AlertHistoryType, applicationSettings.ErrorHistoryType });
				smsActivityType = (Act.Framework.Activities.ActivityType)al.Activities.GetActivityType(applicationSettings.ActivityTypeName);
			}

			if (smsActivityType == null) return;

			sentHistoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.SentHistoryTypeName);
			replyHitoryType = (Act.Framework.Histories.HistoryType)al.Histories.GetHistoryType(smsActivityType, applicationSettings.ReplyHistoryType);
			alertHistoryType = al.Histories.GetHistoryType(smsActivityType, applicationSettings.AlertHistoryType);
			errorHistoryType = al.Histories.GetHistoryType(smsActivityType, applicationSettings.ErrorHistoryType);

            // Counts the missing types, so the array holds the existing types plus exactly the new
            // ones and the slots from e onward are filled.
            int extra = 0;
			if (sentHistoryType == null) extra++;
			if (replyHitoryType == null) extra++;
			if (alertHistoryType == null) extra++;
			if (errorHistoryType == null) extra++;

            var types = (Act.Framework.Histories.HistoryType[])al.actfwk.Histories.GetHistoryTypes(smsActivityType, false, true);

			var bareHistoryTypes = new Act.Framework.Activities.BareCustomHistoryType[types.Length + extra];

			// re-create the list of history types (from the existing history types) and add the missing ones
			bool singleItemUsed = false;
			bool allUsed = false;
			int e;
			// Copies every existing type and notes which clear types are already taken; afterwards
			// e points at the first free slot.
			for (e = 0; e < types.Length; e++) {
				bareHistoryTypes[e] = new Act.Framework.Activities.BareCustomHistoryType(types[e]);
				if (types[e].ClearType == Act.Framework.Histories.HistoryClearType.SingleItem) {
					singleItemUsed = true;
				} else if (types[e].ClearType == Act.Framework.Histories.HistoryClearType.All) {
					allUsed = true;
				}
			}

			bool changed = false;

			if (sentHistoryType == null) {
				// Only one type may take SingleItem. For example, if an existing type already
				// clears SingleItem, the new Sent type gets None.
				var clearType = singleItemUsed ? Act.Framework.Histories.HistoryClearType.None : Act.Framework.Histories.HistoryClearType.SingleItem;
				bareHistoryTypes[e++] = new Act.Framework.Activities.BareCustomHistoryType(applicationSettings.SentHistoryTypeName, "SMS Sent", clearType, false);
				changed = true;
			}

			// Example: if no existing type uses All and Reply, Alert and Error are all missing,
			// Reply gets All and Alert and Error get None.
			if (replyHitoryType == null) {
				// Same rule for All clearing; once Reply, Alert or Error takes All, the later new
				// types fall back to None.
				var iclearType = allUsed ? Act.Framework.Histories.HistoryClearType.None : Act.Framework.Histories.HistoryClearType.All;
				bareHistoryTypes[e++] = new Act.Framework.Activities.BareCustomHistoryType(applicationSettings.ReplyHistoryType, "SMS Reply", iclearType, false);
				allUsed = true;
				changed = true;
			}

			if (alertHistoryType == null) {
				var iclearType = allUsed ? Act.Framework.Histories.HistoryClearType.None : Act.Framework.Histories.HistoryClearType.All;
				bareHistoryTypes[e++] = new Act.Framework.Activities.BareCustomHistoryType(applicationSettings.AlertHistoryType, "Reply Alerts", iclearType, false);
				allUsed = true;
				changed = true;
			}

			if (errorHistoryType == null) {
				var iclearType = allUsed ? Act.Framework.Histories.HistoryClearType.None : Act.Framework.Histories.HistoryClearType.All;
				bareHistoryTypes[e++] = new Act.Framework.Activities.BareCustomHistoryType(applicationSettings.ErrorHistoryType, "SMS Failed", iclearType, false);
				changed = true;
			}

			// save the activity type with all the history types
			if (changed) al.actfwk.Activities.SaveActivityType(smsActivityType, true, bareHistoryTypes);
		}

		/// <summary>
		/// All outputs start as empty strings or false and stay that way unless matching template
		/// files are found.
		/// </summary>
		public bool InitialiseDatabase(out string DEFAULTTEMPLATE_FILENAME, out string ACTIVITY_FILENAME, out bool USEACTIVITYTYPE_TEMPLATES) {

			ACTIVITY_FILENAME = DEFAULTTEMPLATE_FILENAME = "";
			USEACTIVITYTYPE_TEMPLATES = false;

			// Creation runs only when the lookup fails, so a missing error type on its own never
			// triggers it.
			if (!setHistoryTypes(out _)) {
				createHistoryTypes();
			}

            try
            {
                if (Directory.Exists(al.PluginsFolder + @"\Templates"))
                {
                    DirectoryInfo di = new DirectoryInfo(al.PluginsFolder + @"\Templates\");
                    FileInfo[] fi;
                    FileInfo f;
                    // Only files in the top level of the Templates folder whose names start with
                    // SMS and end in .htm are used.
                    fi = di.GetFiles("SMS*.htm", SearchOption.TopDirectoryOnly);
                    for (int i = 0; i < fi.Length; i++)
                    {
                        f = fi[i];
                        if (!File.Exists(f.FullName)) continue;

                        string templateFilename = al.getTemplateFileName(f.Name);
                        // An existing target file is never overwritten, so edited copies survive
                        // each start.
                        if (!File.Exists(templateFilename)) File.Copy(f.FullName, templateFilename);

                        // Names are compared exactly. Any other match, such as SMS_Call.htm, turns
                        // on per-activity-type templates.
                        if (f.Name == "SMS_TEMPLATE.htm")
                        {
                            DEFAULTTEMPLATE_FILENAME = templateFilename;
                        }
                        else if (f.Name == "SMS_ACTIVITY.htm")
                        {
                            ACTIVITY_FILENAME = templateFilename;
                        }
                        else
                        {
                            USEACTIVITYTYPE_TEMPLATES = true;
                        }
                    }
                }
            }
            catch
            {
            }

            // The result comes from a fresh lookup after any creation; template file errors are
            // swallowed above and do not change it.
            return setHistoryTypes(out string _);
		}

		public string getMyReplyToEmailAddress() {
			return settings.emailAddress;
		}


		/// <summary>
		/// Does nothing when the address is unchanged; otherwise it overwrites emails.txt under
		/// ApplicationData\PrinoLio and ignores any IO failure.
		/// </summary>
		public void saveReplyEmailAddress(string EMAIL_ADDRESS) {
			if (settings.emailAddress == EMAIL_ADDRESS) return;

			string path = string.Format(@"{0}\PrinoLio", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));

			string filePath = String.Format(@"{0}\PrinoLio\emails.txt", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));

			try {
				if (!Directory.Exists(path)) Directory.CreateDirectory(path);

				if (Directory.Exists(path)) {
					File.WriteAllText(filePath, EMAIL_ADDRESS);
				}
			} catch {
			}
		}

		public string getDefaultCountryName() {

			// The country name comes from the region of the system regional culture's LCID, not
			// from the UI language.
			CultureInfo uiCultureInfo = SystemSettings.getSystemRegionalSettings();

			RegionInfo region = new RegionInfo(uiCultureInfo.LCID);

			string val = region.DisplayName;

			return val;
		}

		/// <summary>
		/// Throws when the object is null or both its raw and formatted numbers are empty;
		/// otherwise it returns digits only.
		/// </summary>
		public string formatPhoneNumber(PhoneNumber _PhoneNumberObj, int? _DefaultCountryCode, bool? _IncludeCountryCode) {
			string numbersOnly = "";

			if (_PhoneNumberObj != null) {

				string rawNumber = _PhoneNumberObj.RawNumber;
				if (string.IsNullOrEmpty(rawNumber)) rawNumber = _PhoneNumberObj.FormattedNumber;
				if (string.IsNullOrEmpty(rawNumber) && string.IsNullOrEmpty(_PhoneNumberObj.RawNumber)) throw new Exception("No Phone Number supplied");

				if (string.IsNullOrEmpty(rawNumber)) throw new Exception("No valid Phone Number supplied");

				numbersOnly = "";
				foreach (char ch in rawNumber)
					if (Char.IsDigit(ch)) numbersOnly += ch.ToString();

				int countryCode = _PhoneNumberObj.CountryCode;
				// A country code of 0 on the number is replaced by the default, when one is given.
				if (countryCode == 0 && _DefaultCountryCode.HasValue) countryCode = _DefaultCountryCode.Value;

				// Example with code 61: "0412 345 678" becomes "0412345678", the leading zero is
				// dropped, and "61" is prefixed, giving "61412345678".
				if (_IncludeCountryCode == true) {
					if (!string.IsNullOrEmpty(numbersOnly) && !numbersOnly.StartsWith(countryCode.ToString())) {
						if (numbersOnly.StartsWith("0") && numbersOnly.Length > 1) numbersOnly = numbersOnly.Substring(1);

						numbersOnly = countryCode.ToString() + numbersOnly;
					}

				} else {
					// False or null gives national form. Example with code 61: "61412345678" loses
					// "61" and gains a leading zero, giving "0412345678". A number equal to the
					// code alone is kept as it is.
					if (!string.IsNullOrEmpty(numbersOnly) && numbersOnly.StartsWith(countryCode.ToString()) && numbersOnly.Length > countryCode.ToString().Length) numbersOnly = numbersOnly.Substring(countryCode.ToString().Length);
					if (!string.IsNullOrEmpty(numbersOnly) && numbersOnly[0] != '0') numbersOnly = "0" + numbersOnly;
				}

				return numbersOnly;
			} else {
				throw new Exception("Supply a Phone Number Object / Instance");
			}
		}

		/// <summary>
		/// Returns the per-type file (the activity type name plus .htm) when that setting is on and
		/// the file exists. Otherwise it returns the default template if that file exists, or null.
		/// </summary>
		public string getActivityTemplate(Act.Framework.Activities.ActivityType activityType) {
			string template = (settings.UseActivityTypeTemplates == true) ? al.getTemplateFileName(activityType.Name + ".htm") : null;
			if (template != null && File.Exists(template)) {
				//template remains
			} else if (!string.IsNullOrWhiteSpace(settings.DefaultActivityTemplate)) {
				if (File.Exists(settings.DefaultActivityTemplate)) {
					template = settings.DefaultActivityTemplate;
				} else {
					template = null;
				}
			} else {
				template = null;
			}

			return template;
		}

	}
}
