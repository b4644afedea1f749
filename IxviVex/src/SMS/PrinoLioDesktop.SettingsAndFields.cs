/*
 * Formats contact phone numbers into international "+" form, picks and saves the settings file,
 * and toggles the SMS reply menu item according to whether account credentials are set. It also
 * checks, creates, reads and writes three contact fields: opt-out (Bool), last sent and last
 * received (Date). The field checks and reads treat any exception as "field absent" or "false",
 * and the writes ignore failures. Creating fields or activity types needs a local database and an
 * Administrator or Manager role, which canIAddDbFields and isDatabaseInitialised report.
 * isDatabaseInitialised first tries setHistoryTypes and explains a failure only when that call
 * returns false.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;

using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Roles;
using Act.Framework.Users;
using Act.Framework;
using Act.UI;

namespace IxviVex.SMS
{
	partial class PrinoLioDesktop
	{
		/// <summary>
		/// Example: LocalNumber "07700 900123" with CountryCode 44 keeps the digits "07700900123".
		/// These don't start with "44", so the leading 0 is dropped and 44 is prepended, returning
		/// "+447700900123". Digits that already begin with the country code get only the "+". A
		/// number with no digits at all returns just "+".
		/// </summary>
		public static string FormatPhoneNumber(Act.Framework.Phones.PhoneNumber phoneNumberObj) {
			string result= "";
			string number;
			int country;

			if (phoneNumberObj == null) {
				throw new Exception("You must supply a phone number.");
			}

			number = phoneNumberObj.LocalNumber;
			if (String.IsNullOrWhiteSpace(number)) {
				throw new Exception("The phone number is empty.");
			}

			// Keep only the digits, dropping any spaces, apostrophes, pluses, etc
			foreach (char c in number) {
				if (Char.IsDigit(c)) {
					result += c.ToString();
				}
			}

			// Then get the country code (i.e. 44)
			country= phoneNumberObj.CountryCode;

			// Add the country code unless the number already starts with it
			if (!String.IsNullOrWhiteSpace(result) && !result.StartsWith(country.ToString())) {
				// If the phone number starts with a 0 then remove it
				if (result.StartsWith("0") && result.Length > 1) { result = result.Substring(1); }

				result = country.ToString() + result;
			}

			// Put it all back together in one string
			return @"+" + result;
		}
		/******************************************************************************/
		public bool? checkValidity(out string invalidReason) {
			invalidReason = "";
			return true;
		}
		/******************************************************************************/
		public void hideShowCheckForReplies() {
			// Both key and secret must be non-blank for the account to count as configured; a null
			// instance or settings counts as not configured.
			bool accountConfigured = instance != null
				&& instance.settings != null
				&& !String.IsNullOrWhiteSpace(instance.settings.key)
				&& !String.IsNullOrWhiteSpace(instance.settings.secret);

			if (accountConfigured) {
				ActUI a= new ActUI((ActApplication)actApp);
				// The SMSreply item under mnuRootUri gets HideMenuItem(..., true) when configured
				// and false otherwise, and replyCheckingEnabled records the same state.
				a.HideMenuItem(mnuRootUri + "/SMSreply", true);
				replyCheckingEnabled = true;
				return;
			}
			ActUI mui = new ActUI((ActApplication)actApp);
			mui.HideMenuItem(mnuRootUri + "/SMSreply", false);
			replyCheckingEnabled = false;
		}
		/******************************************************************************/
		private void setConfigurationFilename() {
			string envP, fileOfInterest;
			bool fileExists;

			// A Settings.xml in the database folder takes precedence over any per-user file.
			fileOfInterest = al.databasepath + @"\Settings.xml";
			fileExists = System.IO.File.Exists(fileOfInterest);

			if (fileExists) {
				settingsFilename = fileOfInterest;
				return;
			}

			// The fallback is a per-user file, "<ApplicationData>\SMS Manager\<current user
			// name>.xml". The folder is created here so a later saveSettings can write into it.
			envP = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\SMS Manager\";

			if (!System.IO.Directory.Exists(envP)) {
				System.IO.Directory.CreateDirectory(envP);
			}

			settingsFilename = String.Format(@"{0}{1}.xml", envP, al.actfwk.CurrentUser.Name);
		}
		/******************************************************************************/
		public bool saveSettings(string filename =null) {
			try {
				// A null or blank filename falls back to settingsFilename, so
				// setConfigurationFilename must have run before this default save.
				bool specifiedFileName= !String.IsNullOrWhiteSpace(filename);

				if (specifiedFileName) {
					settings.Save(filename);
				}
				else {
					settings.Save(settingsFilename);
				}
				return true;
			}
			catch( Exception E) {
				// Failures are reported to the user in a message box and turned into a false
				// return rather than rethrown.
				System.Windows.MessageBox.Show("Error saving settings to file "+ settingsFilename +". "+ E.Message, "SMS Manager", MessageBoxButton.OK, MessageBoxImage.Error);
				return false;
			}
		}
		/******************************************************************************/
		public bool canIAddDbFields(out string permissionsErrors) {
			// Both problems are collected, each ending in "\n", so the caller can see every reason
			// at once. An empty result means fields may be created.
			StringBuilder s = new StringBuilder();

			if (al.actfwk.ActDatabase.IsRemote) {
				s.Append("New database fields cannot be created in a remote database.\n");
			}

			if (al.actfwk.CurrentUser.Role != al.actfwk.RoleManager.Role_Administrator
				&& al.actfwk.CurrentUser.Role != al.actfwk.RoleManager.Role_Manager) {
				s.Append("You do not have sufficient access rights to create new database fields.\n");
			}

			permissionsErrors= s.ToString();
			return String.IsNullOrWhiteSpace(permissionsErrors);
		}
		/******************************************************************************/
		public bool optOutEnabled() {
			// A non-null descriptor means the field exists. Any exception, such as an unset field
			// name, is treated as the field being absent.
			try {   return al.Contacts.GetContactFieldDescriptor(applicationSettings.OptOutContactFieldName)!= null;
			}
			catch {
				return false;
			}
		}
		/******************************************************************************/
		public bool lastSentEnabled() {
			try {   return al.Contacts.GetContactFieldDescriptor(applicationSettings.LastSendContactFieldName)!= null;
			}
			catch {
				return false;
			}
		}
		/******************************************************************************/
		public bool lastReceivedEnabled() {
			try {   return al.Contacts.GetContactFieldDescriptor(applicationSettings.LastReceivedContactFieldName)!= null;
			}
			catch {
				return false;
			}
		}
		/******************************************************************************/
		public bool enableOptOut() {
			DBFields fields;

			fields= new DBFields(al.actfwk, (ActApplication)actApp);
			// Creates a Bool contact field; success is judged only by a non-null descriptor. This
			// method does not itself call canIAddDbFields.
			FieldDescriptor result= fields.newContactField(applicationSettings.OptOutContactFieldName, FieldDataType.Bool, false, false, false);
			return result!= null;
		}
		/******************************************************************************/
		public bool enableLastSent() {
			DBFields fields;

			fields= new DBFields(al.actfwk, (ActApplication)actApp);
			// Same as enableOptOut, but the field is a Date, matching the DateTime written by
			// SetLastSent.
			FieldDescriptor result= fields.newContactField(applicationSettings.LastSendContactFieldName, FieldDataType.Date, false, false, false);
			return result!= null;
		}
		/******************************************************************************/
		public bool enableLastReceived() {
			DBFields fields;

			fields= new DBFields(al.actfwk, (ActApplication)actApp);
			FieldDescriptor result= fields.newContactField(applicationSettings.LastReceivedContactFieldName, FieldDataType.Date, false, false, false);
			return result!= null;
		}
		/******************************************************************************/
		public void SetLastSent(Contact recipient, DateTime lastSend) {
			try {
				// Save persists the change to the contact. Any failure, for example a missing
				// field, is swallowed, so the contact is left as it was.
				al.Contacts.setField(recipient, applicationSettings.LastSendContactFieldName, lastSend);
				recipient.Save();
			}
			catch { }
		}
		/******************************************************************************/
		public void SetLastReceived(Contact recipient, DateTime lastSend) {
			try {
				// Writes the lastSend argument into the last-received field, then saves, with
				// failures ignored as in SetLastSent.
				al.Contacts.setField(recipient, applicationSettings.LastReceivedContactFieldName, lastSend);
				recipient.Save();
			}
			catch { }
		}
		/******************************************************************************/
		public bool hasOptedOut(Contact recipient) {
			// A missing field or any read error counts as not opted out.
			try {   return al.Contacts.getField_Bool(recipient, applicationSettings.OptOutContactFieldName);
			}
			catch {
				return false;
			}
		}
		/******************************************************************************/
		public bool isDatabaseInitialised(out string validationErrors, bool shortErrors= false) {
			// On success validationErrors is null, and the err text from setHistoryTypes is not
			// used.
			if (setHistoryTypes(out string err)) {
				validationErrors= null;
				return true;
			}

			// The remote check comes before the role check, so a remote database is reported even
			// for an administrator.
			if (al.actfwk.ActDatabase.IsRemote) {
				if (shortErrors) {
					validationErrors= "Remote database";
				}
				else {
					validationErrors= "The "+ IxviVex.Properties.Settings.Default.ProductName +" "+ IxviVex.Properties.Settings.Default.ProductEdition
						+" needs the Activity Type: "+ IxviVex.Properties.Settings.Default.SentHistoryTypeName
						+", which cannot be created in a remote database. Please contact "+ IxviVex.Properties.Settings.Default.SupportName
						+" on "+ IxviVex.Properties.Settings.Default.SupportPhone;
				}
				return false;
			}

			// Administrator and Manager are the only roles accepted, the same rule as in
			// canIAddDbFields.
			if (al.actfwk.CurrentUser.Role != al.actfwk.RoleManager.Role_Administrator
				&& al.actfwk.CurrentUser.Role != al.actfwk.RoleManager.Role_Manager) {
				if (shortErrors) {
					validationErrors= "Insufficient access rights";
				}
				else {
					validationErrors= "The "+ IxviVex.Properties.Settings.Default.ProductName +" "+ IxviVex.Properties.Settings.Default.ProductEdition
						+" needs the Activity Type: "+ IxviVex.Properties.Settings.Default.ReplyHistoryType
						+" as specified in Settings, which is not found in the Global Code Settings Of This Database. An administrator or manager must open the database to create it. Please contact "+ IxviVex.Properties.Settings.Default.SupportName
						+" on "+ IxviVex.Properties.Settings.Default.SupportPhone;
				}
				return false;
			}

			// This path returns false with an empty string, unlike the null set on success.
			validationErrors= "";
			return false;
		}
	}
}
