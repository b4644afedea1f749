/*
 * Sets up SMS account activation and one-time database maintenance from this settings dialog.
 * ActivateAccount packs the form fields into SMS.AccountSettings and hands them to a
 * BackgroundWorker. The worker runs activateAccount off the UI thread, and the completion handler
 * treats a null or blank result string as success, which saves settings and opens the program. The
 * opt-out, reset-last-sent and reset-last-received buttons follow one pattern: confirm with the
 * user, subscribe a one-shot AfterDatabaseLock handler, then force a lock. That handler
 * unsubscribes and runs the matching SMS.OptOut call with the form disabled.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Act.Framework;
using Act.Framework.Database;
using ACT.Core.Extensions;
using MessageMedia.Messages;
using Timer = System.Timers.Timer;
using System.Net.Http;
using SMSActPlugin;

namespace IxviVex
{
	internal partial class SMSConfigFrm : Form
	{
		/// <summary>
		/// The form is disabled for the whole round trip so activation cannot be started twice;
		/// only the completion handler's finally block enables it again.
		/// </summary>
		private void ActivateAccount()
		{
			this.Enabled = false;

			// A fresh worker is created on each call, so handlers are attached to that instance
			// only and never accumulate across attempts.
			activator = new BackgroundWorker();
			activator.DoWork += Activator_DoWork;
			activator.RunWorkerCompleted += Activator_RunWorkerCompleted;

			// Settings are read from the controls here on the UI thread because the worker thread
			// must not touch controls; it gets them only as its argument.
			SMS.AccountSettings settings = new SMS.AccountSettings()
			{
				email = txtEmail.Text,
				actDbName = SMS.PrinoLioDesktop.instance.al.actfwk.ToString(),
				actDbPath = SMS.PrinoLioDesktop.instance.al.actfwk.Database.DatabasePath,
				actUserId = SMS.PrinoLioDesktop.instance.al.actfwk.CurrentUser.UID,
				actUserName = SMS.PrinoLioDesktop.instance.al.actfwk.User,
				mmKey = txtMMKey.Text,
				mmSecret = txtMMSecret.Text,
				location = cmbLocation.Text,
				isActive = true,
				isTrialAvailable = false,
				processReplies = null,
			};

			// The settings object arrives in Activator_DoWork as e.Argument.
			activator.RunWorkerAsync(settings);

			return;
		}

		/// <summary>
		/// Raised back on the UI thread, so the controls can be updated directly. If DoWork threw,
		/// reading e.Result throws, and that exception lands in the catch block and is shown as the
		/// failure reason.
		/// </summary>
		private void Activator_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			try
			{
				// A null or whitespace result means activation succeeded; a result that is not a
				// string makes the cast throw into the catch block.
				if(e.Result == null || string.IsNullOrWhiteSpace((string)e.Result))
				{
                    ACTBox.Show(LanguageStrings.frmSMSConfig_SMSProgramActivated, SMS.PrinoLioDesktop.ProgramName);

					// The activation flag is cleared before saveSettings runs; the dialog closes
					// with OK only when saveSettings returns true, while false or null leaves it
					// open.
					requires_activation = false;
					this.Enabled = true;
					if(saveSettings(null) ?? false)
					{
						SMS.PrinoLioDesktop.instance.OpenProgram();
						DialogResult = DialogResult.OK;
						this.Close();
					}
				}
				else
				{
					// A result that begins with the localized login-failure text gets the
					// incorrect-login message; any other text is shown verbatim inside the
					// failure-reason format.
					if(e.Result.ToString().StartsWith(LanguageStrings.frmSMSConfig_LoginNotSuccessful))
						MessageBox.Show(LanguageStrings.frmSMSConfig_IncorrectLogin, LanguageStrings.frmSMSConfig_ActivationFailed);
					else
                        ACTBox.Show(string.Format(LanguageStrings.frmSMSConfig_ActivationFailedWithReason, e.Result), LanguageStrings.frmSMSConfig_ActivationFailure);
				}
			}
			catch(Exception ex)
			{
				ACTBox.Show(string.Format(LanguageStrings.frmSMSConfig_ActivationFailedWithReason, ex.Message), LanguageStrings.frmSMSConfig_ActivationFailure);
			}
			finally
			{
				// Runs on success, failure and exception alike, so the form is never left
				// disabled.
				this.Enabled = true;
			}
		}

		/// <summary>
		/// Runs on a thread-pool thread; activateAccount reports its outcome through the out
		/// string, which becomes e.Result for the completion handler.
		/// </summary>
		private void Activator_DoWork(object sender, DoWorkEventArgs e)
		{
			string returnValue;

			if(e.Argument is SMS.AccountSettings)
			{
				activateAccount((SMS.AccountSettings)e.Argument, out returnValue);
				e.Result = returnValue;
			}
			else
				return;
		}

		/// <summary>
		/// The trial request is awaited, so the UI thread stays responsive while it runs.
		/// </summary>
		private async void lnkTrial_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			await SMS.Trial.BeginTrial();
		}

		private void btnDefaultBrowse_Click(object sender, EventArgs e)
		{
			var openFileDialog = new OpenFileDialog();
			openFileDialog.Filter = "HTML files (*.html)|*.html|All files(*.*)|*.*";
			openFileDialog.Title = "Select default template";
			openFileDialog.InitialDirectory = Act.Framework.ActPaths.User_Documents;

			// Cancelling the dialog leaves the template path unchanged.
			if(openFileDialog.ShowDialog() != DialogResult.OK)
				return;

			txtDefaultTemplate.Text = openFileDialog.FileName;
		}

		/// <summary>
		/// The default prompt is an OK/Cancel question.
		/// </summary>
		private void btnSMSOptOut_Click(object sender, EventArgs e)
		{
			string queryDescription;
			MessageBoxButtons messageBoxButtons;
			MessageBoxIcon messageBoxIcon;

			queryDescription = LanguageStrings.frmSMSConfig_AlternateQueryAsk;

			messageBoxButtons = MessageBoxButtons.OKCancel;
			messageBoxIcon = MessageBoxIcon.Question;

			// Only when the lock cannot be taken at once and more than one user is logged in does
			// the prompt change to an OK-only warning; if the count is unknown or 1, the question
			// stays.
			if(!SMS.PrinoLioDesktop.instance.al.actfwk.Database.CanILockImmediately())
			{
				if(SMS.PrinoLioDesktop.instance.al.actDB.NumberOfLoggedInUsers is int connectedUsers && connectedUsers > 1)
				{
					// The count uses the n0 format, so 1200 users shows with a group separator
					// according to the current culture, for example 1,200.
					queryDescription = $"{LanguageStrings.frmSMSConfig_AlternateQueryAsk} {string.Format(LanguageStrings.frm_ConnectedUsers, $"{connectedUsers:n0}")}";

					messageBoxButtons = MessageBoxButtons.OK;
					messageBoxIcon = MessageBoxIcon.Exclamation;
				}
			}

			// Proceeding needs both OK and a Question icon, so in the warning case pressing OK
			// still returns and no lock is forced.
			if(ACTBox.Show(queryDescription, LanguageStrings.frmSMSConfig_AddOptOutMessage, messageBoxButtons, messageBoxIcon) != DialogResult.OK
				|| (messageBoxIcon != MessageBoxIcon.Question))
				return;

			// Subscribing before ForceLocking ensures the handler is attached before the lock
			// event can fire.
			SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock += Database_AfterDatabaseLock;
			SMS.PrinoLioDesktop.instance.al.actfwk.Database.ForceLocking(DatabaseLockReason.UserAction);


			return;
		}

		private void Database_AfterDatabaseLock(object sender, DatabaseLockInformation databaseLockInformation)
		{
            // Unsubscribing first makes the handler run once per click, so a later lock from
            // another button cannot add the opt-out again.
            SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock -= Database_AfterDatabaseLock;

			AddSMSOptOut();
		}

		/// <summary>
		/// On success the button is disabled and relabelled so it cannot be repeated from this
		/// form; a false result or an exception leaves the controls unchanged and shows no message.
		/// </summary>
		private void AddSMSOptOut()
		{
			this.Enabled = false;
			try
			{
				if(SMS.OptOut.AddOptOut(SMS.PrinoLioDesktop.instance))
				{
					btnSMSOptOut.Text = LanguageStrings.batcv_OptOut_Added;
					btnSMSOptOut.Enabled = false;

					lblOptOut.Text = LanguageStrings.frmSMSConfig_OptOutAdded;

					ACTBox.Show(LanguageStrings.frmSMSConfig_OptOutAdded, LanguageStrings.frm_Success, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
			}
			catch
			{
			}
			finally
			{
				this.Enabled = true;
			}
		}

		/// <summary>
		/// Same confirmation rules as the opt-out button, but the action resets the last-sent
		/// record.
		/// </summary>
		private void btnLastSent_Click(object sender, EventArgs e)
		{
			string queryDescription;
			MessageBoxButtons messageBoxButtons;
			MessageBoxIcon messageBoxIcon;

			queryDescription = LanguageStrings.frmSMSConfig_ResetLastSendQueryAsk;

			messageBoxButtons = MessageBoxButtons.OKCancel;
			messageBoxIcon = MessageBoxIcon.Question;

			if(!SMS.PrinoLioDesktop.instance.al.actfwk.Database.CanILockImmediately())
			{
				if(SMS.PrinoLioDesktop.instance.al.actDB.NumberOfLoggedInUsers is int connectedUsers && connectedUsers > 1)
				{
					queryDescription = $"{LanguageStrings.frmSMSConfig_ResetLastSendQueryAsk} {string.Format(LanguageStrings.frm_ConnectedUsers, $"{connectedUsers:n0}")}";

					messageBoxButtons = MessageBoxButtons.OK;
					messageBoxIcon = MessageBoxIcon.Exclamation;
				}
			}

			if(ACTBox.Show(queryDescription, LanguageStrings.frmSMSConfig_ResetLastReceived, messageBoxButtons, messageBoxIcon) != DialogResult.OK
				|| messageBoxIcon != MessageBoxIcon.Question)
				return;

			// One-shot handler attached before locking, as in the opt-out flow.
			SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock += Database_AfterDatabaseLock_LastSmsSent;
			SMS.PrinoLioDesktop.instance.al.actfwk.Database.ForceLocking(DatabaseLockReason.UserAction);

			return;
		}

		private void Database_AfterDatabaseLock_LastSmsSent(object sender, DatabaseLockInformation databaseLockInformation)
		{
			// Removed before doing the work so each forced lock triggers only this click's reset.
			SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock -= Database_AfterDatabaseLock_LastSmsSent;

			AddLastSMSSent();
		}

		/// <summary>
		/// Success disables the button and updates its label; failure is silent and the form is
		/// re-enabled either way.
		/// </summary>
		private void AddLastSMSSent()
		{
			this.Enabled = false;
			try
			{
				if(SMS.OptOut.ResetLastSMSSent(SMS.PrinoLioDesktop.instance))
				{
					btnLastSent.Text = LanguageStrings.batcv_LastSentReset_Added;
					btnLastSent.Enabled = false;

					lblLastSent.Text = LanguageStrings.frmSMSConfig_LastSentReset;

					ACTBox.Show(LanguageStrings.frmSMSConfig_LastSentReset, LanguageStrings.frm_Success, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
			}
			catch
			{
			}
			finally
			{
				this.Enabled = true;
			}
		}

		/// <summary>
		/// Same confirmation pattern, here resetting the last-received date/time.
		/// </summary>
		private void btnLastReceived_Click(object sender, EventArgs e)
		{
			string queryDescription;
			MessageBoxButtons messageBoxButtons;
			MessageBoxIcon messageBoxIcon;

			queryDescription = LanguageStrings.frmSMSConfig_ResetLastReceivedQueryAsk;

			messageBoxButtons = MessageBoxButtons.OKCancel;
			messageBoxIcon = MessageBoxIcon.Question;

			if(!SMS.PrinoLioDesktop.instance.al.actfwk.Database.CanILockImmediately())
			{
				if(SMS.PrinoLioDesktop.instance.al.actDB.NumberOfLoggedInUsers is int connectedUsers && connectedUsers > 1)
				{
					queryDescription = $"{LanguageStrings.frmSMSConfig_ResetLastReceivedQueryAsk} {string.Format(LanguageStrings.frm_ConnectedUsers, $"{connectedUsers:n0}")}";

					messageBoxButtons = MessageBoxButtons.OK;
					messageBoxIcon = MessageBoxIcon.Exclamation;
				}
			}

			if(ACTBox.Show(queryDescription, LanguageStrings.frmSMSConfig_AcceptMessagesFromTime, messageBoxButtons, messageBoxIcon) != DialogResult.OK
				|| messageBoxIcon != MessageBoxIcon.Question)
				return;

            // Handler attached before the lock is forced so the lock event is not missed.
            SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock += Database_AfterDatabaseLock_LastSmsReceived;
            SMS.PrinoLioDesktop.instance.al.actfwk.Database.ForceLocking(DatabaseLockReason.UserAction);

            return;
		}

		private void Database_AfterDatabaseLock_LastSmsReceived(object sender, DatabaseLockInformation databaseLockInformation)
		{
            // Detached first so the reset runs only once per click.
            SMS.PrinoLioDesktop.instance.al.actfwk.Database.AfterDatabaseLock -= Database_AfterDatabaseLock_LastSmsReceived;

            AddLastSMSReceived();
		}

		/// <summary>
		/// Only a true result from ResetLastReceivedDateTime changes the button and label; the
		/// finally block always re-enables the form.
		/// </summary>
		private void AddLastSMSReceived()
		{
			this.Enabled = false;
			try
			{
				if(SMS.OptOut.ResetLastReceivedDateTime(SMS.PrinoLioDesktop.instance))
				{
					btnLastReceived.Text = LanguageStrings.batcv_LastReceivedReset_Added;
					btnLastReceived.Enabled = false;

					lblLastReceived.Text = LanguageStrings.frmSMSConfig_LastReceivedReset;

					ACTBox.Show(LanguageStrings.frmSMSConfig_LastReceivedReset, LanguageStrings.frm_Success, MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
			}
			catch
			{
			}
			finally
			{
				this.Enabled = true;
			}
		}

		private void lnkDownload_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
            // Opens the download address in the system default browser rather than inside the
            // plug-in.
            Applications.OpenWebPage_InDefaultBrowser(SMS.Update.downloadUrl);

			return;
		}

		private void btnTemplates_Edit_Click(object sender, EventArgs e)
		{
			// Shown modally, so this handler blocks until the template editor closes.
			frmEditTemplate f = new frmEditTemplate(SMS.PrinoLioDesktop.instance.al);
			f.ShowDialog();
		}

		private void lnkUserGuide_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			Applications.OpenWebPage_InDefaultBrowser(supportLinks.actOnlineHelp);
		}

		/// <summary>
		/// The _Fr handlers open the French counterparts of the help and phone-support links.
		/// </summary>
		private void lnkUserGuide_LinkClicked_Fr(object sender, LinkLabelLinkClickedEventArgs e)
		{
			Applications.OpenWebPage_InDefaultBrowser(supportLinks.actUserGuideFrench);
		}

		private void lnkActPhoneSupport_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			Applications.OpenWebPage_InDefaultBrowser(supportLinks.actPhone);
		}

		private void lnkActPhoneSupport_LinkClicked_Fr(object sender, LinkLabelLinkClickedEventArgs e)
		{
			Applications.OpenWebPage_InDefaultBrowser(supportLinks.actFrenchPhone);
		}

		private void lnkActSupport_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			Applications.OpenWebPage_InDefaultBrowser(supportLinks.actSupport);
		}
	}
}
