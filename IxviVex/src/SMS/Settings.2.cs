/*
 * Holds persisted settings as indented JSON that omits nulls. Load prefers that file, otherwise
 * migrates a legacy XML configuration into it, otherwise returns constructor defaults with isNew
 * set. The secret is stored encrypted and is read and written through GetSecret and SetSecret.
 */
using Act.UI.Email;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace IxviVex.SMS
{
	public class Settings
	{
		private string ek;

		public string key { get; set; }
		public string secret { get; set; }

		public string GetSecret()
		{
			string secret = "";
			// Returns an empty string when no secret is stored or when decryption throws.
			try { if (!string.IsNullOrWhiteSpace(this.secret)) secret = (string)Encryption.Decrypt(this.secret, ek); } catch { secret = ""; }
			return secret;
		}
		public void SetSecret(string newSecret)
		{
			// A blank value clears the stored secret instead of encrypting it, and an encryption
			// failure also leaves it empty.
			try { if (!string.IsNullOrWhiteSpace(newSecret)) secret = (string)Encryption.Encrypt(newSecret, ek); else secret = ""; } catch { secret = ""; }
		}

		public int? maxMessagesPerSend { get; set; }
		public string emailAddress { get; set; }
		public string location { get; set; }
		public Guid? accountId { get; set; }
		public bool? AutoCheck4Replies { get; set; }
		public int? AutoCheck4RepliesWaitMinutes { get; set; }
		public bool? EmailReplies { get; set; }
		public bool? IncludeOriginalTextInReply { get; set; }
		/// <summary>
		/// Checks only that the stored encrypted secret is present, not that it decrypts.
		/// </summary>
		public bool? isActivated { get { return !string.IsNullOrWhiteSpace(this.key) && !string.IsNullOrWhiteSpace(this.secret); } }
		/// <summary>
		/// True only for a trial account that still lacks a key or a secret.
		/// </summary>
		public bool? inTrial { get { return trialAccount != null && trialAccount.isTrial.GetValueOrDefault() ? string.IsNullOrEmpty(this.key) || string.IsNullOrWhiteSpace(this.secret) : false; } }

		public AccountSettings trialAccount { get; set; }

		public bool? LogOnly { get; set; }
		public bool? DebugMode { get; set; }
		public bool? ReplyLogging { get; set; }
		public bool? UseActivityTypeTemplates { get; set; }
		public string DefaultActivityTemplate { get; set; }
		public string DefaultTemplate { get; set; }

		public bool isNew()
		{
			return accountId == null && (string.IsNullOrWhiteSpace(emailAddress) || string.IsNullOrWhiteSpace(location));
		}

		public void Save(string filename)
		{
			// Skipping nulls lets Load keep the constructor defaults for any field left unset.
			string json = JsonConvert.SerializeObject(this, Formatting.Indented, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
			File.WriteAllText(filename, json);
		}

		public static Settings Load(string filename, out bool isNew)
		{
			Settings settings = null;
			bool oldExists = File.Exists(filename);
			if (oldExists)
				try
				{
					string json = File.ReadAllText(filename);
					isNew = false;
					settings = JsonConvert.DeserializeObject<Settings>(json);
					if (settings != null)
						return settings;
				}
				catch {; }
			// Reached when the JSON file is missing, fails to read or parse, or yields null.
			settings = LegacySettings.LoadXmlConfiguration();
			if (settings == null)
			{
				isNew = true;
				settings = new Settings();
			}
			else
			{
				// Migrates the legacy settings so the next Load reads the JSON file instead.
				settings.Save(filename);
				isNew = false;
			}
			return settings;
		}

		public Settings()
		{
			ek = "ENCRYPTION_KEY_PLACEHOLDER";
			maxMessagesPerSend = 500;
			AutoCheck4Replies = false;
			AutoCheck4RepliesWaitMinutes = 5;
			EmailReplies = true;
			IncludeOriginalTextInReply = true;
			trialAccount = null;
		}
	}
}
