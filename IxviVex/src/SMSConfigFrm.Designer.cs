namespace IxviVex
{
	using System.Drawing;
	using System.Windows.Forms;

	partial class SMSConfigFrm
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if(disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Three pages: Get Started (floGetStarted), the account and its settings (floAccount) and
		/// the help and support links. The step panels start in their page; SetStepOne and
		/// SetStepThree move them between the pages.
		/// </summary>
		private void InitializeComponent()
		{
			this.tabConfig = new TabControl();
			this.tabGetStarted = new TabPage();
			this.tabAccount = new TabPage();
			this.tabHelp = new TabPage();
			this.floGetStarted = new FlowLayoutPanel();
			this.floAccount = new FlowLayoutPanel();
			this.floHelp = new FlowLayoutPanel();
			this.lblProductDescription = new Label();
			this.lblOne = new Label();
			this.pnlCreateAT = new Panel();
			this.lblATHeading = new Label();
			this.pnlATButton = new Panel();
			this.btnATCreate = new Button();
			this.pnlATPermissions = new Panel();
			this.lblATPermissions = new Label();
			this.pnlATCreated = new Panel();
			this.lblTwo = new Label();
			this.lblDetails = new Label();
			this.lblThree = new Label();
			this.pnlGSPrivaycTerms = new Panel();
			this.cmbGSLocation = new ComboBox();
			this.lnkTerms = new LinkLabel();
			this.lnkPrivacy = new LinkLabel();
			this.lblGSTrialStatus = new Label();
			this.pnlTrialButton = new Panel();
			this.btnGSStartTrial = new Button();
			this.pnlInTrialDescription = new Panel();
			this.lblTrialReplies = new Label();
			this.pnlCreateTrialDescription = new Panel();
			this.lblMinutes = new Label();
			this.lblRepliesPaid = new Label();
			this.lblRepliesTrials = new Label();
			this.linkLabel1 = new LinkLabel();
			this.linkLabel7 = new LinkLabel();
			this.label1 = new Label();
			this.cmbLocation = new ComboBox();
			this.pnlTrial = new Panel();
			this.label2 = new Label();
			this.txtEmail = new TextBox();
			this.btnValidateEmail = new Button();
			this.lnkTrial = new LinkLabel();
			this.lblTrialStatus = new Label();
			this.pnlContactMM = new Panel();
			this.lnkContactMM = new LinkLabel();
			this.label3 = new Label();
			this.txtMMKey = new TextBox();
			this.label4 = new Label();
			this.txtMMSecret = new TextBox();
			this.lnkCreateKeys = new LinkLabel();
			this.pnlPrivacyTerms = new Panel();
			this.lnkNewAccount = new LinkLabel();
			this.chkAutoReplies = new CheckBox();
			this.label5 = new Label();
			this.numReplyWait = new NumericUpDown();
			this.chkEmailReplies = new CheckBox();
			this.chkIncludeOriginal = new CheckBox();
			this.label6 = new Label();
			this.txtDefaultTemplate = new TextBox();
			this.btnDefaultBrowse = new Button();
			this.btnTemplates_Edit = new Button();
			this.btnSMSOptOut = new Button();
			this.lblOptOut = new Label();
			this.btnLastSent = new Button();
			this.lblLastSent = new Label();
			this.btnLastReceived = new Button();
			this.lblLastReceived = new Label();
			this.lnkUserGuide = new LinkLabel();
			this.lnkUserGuideFr = new LinkLabel();
			this.lnkActSupport = new LinkLabel();
			this.lnkActSupportFr = new LinkLabel();
			this.lnkActPhoneSupport = new LinkLabel();
			this.lnkActPhoneSupportFr = new LinkLabel();
			this.lnkMMSupport = new LinkLabel();
			this.lnkMMSupportFr = new LinkLabel();
			this.lnkDownload = new LinkLabel();
			this.lnkOpenLogs = new LinkLabel();
			this.btnOK = new Button();
			this.tabConfig.SuspendLayout();
			this.tabGetStarted.SuspendLayout();
			this.tabAccount.SuspendLayout();
			this.tabHelp.SuspendLayout();
			this.floGetStarted.SuspendLayout();
			this.floAccount.SuspendLayout();
			this.floHelp.SuspendLayout();
			this.pnlCreateAT.SuspendLayout();
			this.pnlATButton.SuspendLayout();
			this.pnlATPermissions.SuspendLayout();
			this.pnlGSPrivaycTerms.SuspendLayout();
			this.pnlTrialButton.SuspendLayout();
			this.pnlInTrialDescription.SuspendLayout();
			this.pnlCreateTrialDescription.SuspendLayout();
			this.pnlTrial.SuspendLayout();
			this.pnlContactMM.SuspendLayout();
			this.pnlPrivacyTerms.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.numReplyWait)).BeginInit();
			this.SuspendLayout();
			// 
			// tabConfig
			// 
			this.tabConfig.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			this.tabConfig.Controls.Add(this.tabGetStarted);
			this.tabConfig.Controls.Add(this.tabAccount);
			this.tabConfig.Controls.Add(this.tabHelp);
			this.tabConfig.Location = new Point(8, 8);
			this.tabConfig.Name = "tabConfig";
			this.tabConfig.SelectedIndex = 0;
			this.tabConfig.Size = new Size(484, 500);
			this.tabConfig.TabIndex = 0;
			// 
			// tabGetStarted
			// 
			this.tabGetStarted.Controls.Add(this.floGetStarted);
			this.tabGetStarted.Name = "tabGetStarted";
			this.tabGetStarted.Text = "Get Started";
			this.tabGetStarted.TabIndex = 0;
			// 
			// tabAccount
			// 
			this.tabAccount.Controls.Add(this.floAccount);
			this.tabAccount.Name = "tabAccount";
			this.tabAccount.Text = "Account Settings";
			this.tabAccount.TabIndex = 1;
			// 
			// tabHelp
			// 
			this.tabHelp.Controls.Add(this.floHelp);
			this.tabHelp.Name = "tabHelp";
			this.tabHelp.Text = "Help && Support";
			this.tabHelp.TabIndex = 2;
			// 
			// floGetStarted
			// 
			this.floGetStarted.AutoScroll = true;
			this.floGetStarted.Controls.Add(this.lblProductDescription);
			this.floGetStarted.Controls.Add(this.lblOne);
			this.floGetStarted.Controls.Add(this.pnlCreateAT);
			this.floGetStarted.Controls.Add(this.pnlATButton);
			this.floGetStarted.Controls.Add(this.pnlATPermissions);
			this.floGetStarted.Controls.Add(this.pnlATCreated);
			this.floGetStarted.Controls.Add(this.lblTwo);
			this.floGetStarted.Controls.Add(this.lblDetails);
			this.floGetStarted.Controls.Add(this.lblThree);
			this.floGetStarted.Controls.Add(this.pnlGSPrivaycTerms);
			this.floGetStarted.Controls.Add(this.lblGSTrialStatus);
			this.floGetStarted.Controls.Add(this.pnlTrialButton);
			this.floGetStarted.Controls.Add(this.pnlInTrialDescription);
			this.floGetStarted.Controls.Add(this.pnlCreateTrialDescription);
			this.floGetStarted.Controls.Add(this.linkLabel1);
			this.floGetStarted.Controls.Add(this.linkLabel7);
			this.floGetStarted.Dock = DockStyle.Fill;
			this.floGetStarted.FlowDirection = FlowDirection.TopDown;
			this.floGetStarted.Name = "floGetStarted";
			this.floGetStarted.Padding = new Padding(6);
			this.floGetStarted.WrapContents = false;
			// 
			// lblProductDescription
			// 
			this.lblProductDescription.AutoSize = true;
			this.lblProductDescription.MaximumSize = new Size(440, 0);
			this.lblProductDescription.Name = "lblProductDescription";
			this.lblProductDescription.Text = "Complete the three steps below to send SMS from Act!";
			// 
			// lblOne: gray until the step is done (SetStepOne turns it black)
			// 
			this.lblOne.AutoSize = true;
			this.lblOne.ForeColor = Color.Gray;
			this.lblOne.Name = "lblOne";
			this.lblOne.Text = "1. Install the SMS activity type in this database";
			// 
			// pnlCreateAT
			// 
			this.pnlCreateAT.Controls.Add(this.lblATHeading);
			this.pnlCreateAT.Name = "pnlCreateAT";
			this.pnlCreateAT.Size = new Size(440, 24);
			// 
			// lblATHeading
			// 
			this.lblATHeading.AutoSize = true;
			this.lblATHeading.Location = new Point(12, 4);
			this.lblATHeading.Name = "lblATHeading";
			this.lblATHeading.Text = "SMS activity type";
			// 
			// pnlATButton
			// 
			this.pnlATButton.Controls.Add(this.btnATCreate);
			this.pnlATButton.Name = "pnlATButton";
			this.pnlATButton.Size = new Size(440, 32);
			// 
			// btnATCreate
			// 
			this.btnATCreate.Location = new Point(12, 3);
			this.btnATCreate.Name = "btnATCreate";
			this.btnATCreate.Size = new Size(120, 25);
			this.btnATCreate.Text = "Install";
			this.btnATCreate.Click += new System.EventHandler(this.btnATCreate_Click);
			// 
			// pnlATPermissions
			// 
			this.pnlATPermissions.AutoSize = true;
			this.pnlATPermissions.Controls.Add(this.lblATPermissions);
			this.pnlATPermissions.MinimumSize = new Size(440, 0);
			this.pnlATPermissions.Name = "pnlATPermissions";
			// 
			// lblATPermissions
			// 
			this.lblATPermissions.AutoSize = true;
			this.lblATPermissions.Location = new Point(12, 4);
			this.lblATPermissions.MaximumSize = new Size(420, 0);
			this.lblATPermissions.Name = "lblATPermissions";
			this.lblATPermissions.Text = "An administrator or manager must install it.";
			// 
			// pnlATCreated
			// 
			this.pnlATCreated.Name = "pnlATCreated";
			this.pnlATCreated.Size = new Size(440, 4);
			// 
			// lblTwo
			// 
			this.lblTwo.AutoSize = true;
			this.lblTwo.ForeColor = Color.Gray;
			this.lblTwo.Name = "lblTwo";
			this.lblTwo.Text = "2. Licence";
			// 
			// lblDetails
			// 
			this.lblDetails.AutoSize = true;
			this.lblDetails.MaximumSize = new Size(440, 0);
			this.lblDetails.Name = "lblDetails";
			this.lblDetails.Padding = new Padding(12, 0, 0, 0);
			// 
			// lblThree
			// 
			this.lblThree.AutoSize = true;
			this.lblThree.ForeColor = Color.Gray;
			this.lblThree.Name = "lblThree";
			this.lblThree.Text = "3. Connect your SMS account or start a trial";
			// 
			// pnlGSPrivaycTerms
			// 
			this.pnlGSPrivaycTerms.Controls.Add(this.cmbGSLocation);
			this.pnlGSPrivaycTerms.Controls.Add(this.lnkTerms);
			this.pnlGSPrivaycTerms.Controls.Add(this.lnkPrivacy);
			this.pnlGSPrivaycTerms.Name = "pnlGSPrivaycTerms";
			this.pnlGSPrivaycTerms.Size = new Size(440, 30);
			// 
			// cmbGSLocation: the region codes GetPrivacyTermsUrl knows
			// 
			this.cmbGSLocation.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbGSLocation.Items.AddRange(new object[] { "au", "ca", "uk", "us" });
			this.cmbGSLocation.Location = new Point(12, 4);
			this.cmbGSLocation.Name = "cmbGSLocation";
			this.cmbGSLocation.Size = new Size(80, 21);
			this.cmbGSLocation.TabIndex = 0;
			// 
			// lnkTerms
			// 
			this.lnkTerms.AutoSize = true;
			this.lnkTerms.Location = new Point(110, 7);
			this.lnkTerms.Name = "lnkTerms";
			this.lnkTerms.TabIndex = 1;
			this.lnkTerms.Text = "Terms and conditions";
			this.lnkTerms.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkTerms_LinkClicked);
			// 
			// lnkPrivacy
			// 
			this.lnkPrivacy.AutoSize = true;
			this.lnkPrivacy.Location = new Point(260, 7);
			this.lnkPrivacy.Name = "lnkPrivacy";
			this.lnkPrivacy.TabIndex = 2;
			this.lnkPrivacy.Text = "Privacy policy";
			this.lnkPrivacy.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkPrivacy_LinkClicked);
			// 
			// lblGSTrialStatus
			// 
			this.lblGSTrialStatus.AutoSize = true;
			this.lblGSTrialStatus.Name = "lblGSTrialStatus";
			this.lblGSTrialStatus.Padding = new Padding(12, 0, 0, 0);
			// 
			// pnlTrialButton
			// 
			this.pnlTrialButton.Controls.Add(this.btnGSStartTrial);
			this.pnlTrialButton.Name = "pnlTrialButton";
			this.pnlTrialButton.Size = new Size(440, 32);
			// 
			// btnGSStartTrial
			// 
			this.btnGSStartTrial.Location = new Point(12, 3);
			this.btnGSStartTrial.Name = "btnGSStartTrial";
			this.btnGSStartTrial.Size = new Size(120, 25);
			this.btnGSStartTrial.Text = "Start Trial";
			this.btnGSStartTrial.Click += new System.EventHandler(this.btnGSStartTrial_Click);
			// 
			// pnlInTrialDescription: shown by SetStepThree during a trial
			// 
			this.pnlInTrialDescription.Controls.Add(this.lblTrialReplies);
			this.pnlInTrialDescription.Name = "pnlInTrialDescription";
			this.pnlInTrialDescription.Size = new Size(440, 24);
			this.pnlInTrialDescription.Visible = false;
			// 
			// lblTrialReplies
			// 
			this.lblTrialReplies.AutoSize = true;
			this.lblTrialReplies.Location = new Point(12, 4);
			this.lblTrialReplies.Name = "lblTrialReplies";
			// 
			// pnlCreateTrialDescription: shown by SetStepThree while there is no account or trial
			// 
			this.pnlCreateTrialDescription.Controls.Add(this.lblMinutes);
			this.pnlCreateTrialDescription.Controls.Add(this.lblRepliesPaid);
			this.pnlCreateTrialDescription.Controls.Add(this.lblRepliesTrials);
			this.pnlCreateTrialDescription.Name = "pnlCreateTrialDescription";
			this.pnlCreateTrialDescription.Size = new Size(440, 62);
			this.pnlCreateTrialDescription.Visible = false;
			// 
			// lblMinutes
			// 
			this.lblMinutes.AutoSize = true;
			this.lblMinutes.Location = new Point(12, 4);
			this.lblMinutes.Name = "lblMinutes";
			this.lblMinutes.Text = "Messages sent during the trial are free";
			// 
			// lblRepliesPaid
			// 
			this.lblRepliesPaid.AutoSize = true;
			this.lblRepliesPaid.Location = new Point(12, 22);
			this.lblRepliesPaid.Name = "lblRepliesPaid";
			this.lblRepliesPaid.Text = "With your own account, replies are recorded in Act!";
			// 
			// lblRepliesTrials
			// 
			this.lblRepliesTrials.AutoSize = true;
			this.lblRepliesTrials.Location = new Point(12, 40);
			this.lblRepliesTrials.Name = "lblRepliesTrials";
			this.lblRepliesTrials.Text = "Replies are emailed to you during the trial";
			// 
			// linkLabel1
			// 
			this.linkLabel1.AutoSize = true;
			this.linkLabel1.Name = "linkLabel1";
			this.linkLabel1.Text = "Create your API keys";
			this.linkLabel1.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linkLabel1_LinkClicked);
			// 
			// linkLabel7
			// 
			this.linkLabel7.AutoSize = true;
			this.linkLabel7.Name = "linkLabel7";
			this.linkLabel7.Text = "Need help? Contact support";
			this.linkLabel7.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linkLabel7_LinkClicked);
			// 
			// floAccount
			// 
			this.floAccount.AutoScroll = true;
			this.floAccount.Controls.Add(this.label1);
			this.floAccount.Controls.Add(this.cmbLocation);
			this.floAccount.Controls.Add(this.pnlTrial);
			this.floAccount.Controls.Add(this.pnlContactMM);
			this.floAccount.Controls.Add(this.label3);
			this.floAccount.Controls.Add(this.txtMMKey);
			this.floAccount.Controls.Add(this.label4);
			this.floAccount.Controls.Add(this.txtMMSecret);
			this.floAccount.Controls.Add(this.lnkCreateKeys);
			this.floAccount.Controls.Add(this.pnlPrivacyTerms);
			this.floAccount.Controls.Add(this.chkAutoReplies);
			this.floAccount.Controls.Add(this.label5);
			this.floAccount.Controls.Add(this.numReplyWait);
			this.floAccount.Controls.Add(this.chkEmailReplies);
			this.floAccount.Controls.Add(this.chkIncludeOriginal);
			this.floAccount.Controls.Add(this.label6);
			this.floAccount.Controls.Add(this.txtDefaultTemplate);
			this.floAccount.Controls.Add(this.btnDefaultBrowse);
			this.floAccount.Controls.Add(this.btnTemplates_Edit);
			this.floAccount.Controls.Add(this.btnSMSOptOut);
			this.floAccount.Controls.Add(this.lblOptOut);
			this.floAccount.Controls.Add(this.btnLastSent);
			this.floAccount.Controls.Add(this.lblLastSent);
			this.floAccount.Controls.Add(this.btnLastReceived);
			this.floAccount.Controls.Add(this.lblLastReceived);
			this.floAccount.Dock = DockStyle.Fill;
			this.floAccount.FlowDirection = FlowDirection.TopDown;
			this.floAccount.Name = "floAccount";
			this.floAccount.Padding = new Padding(6);
			this.floAccount.WrapContents = false;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Name = "label1";
			this.label1.Text = "Location";
			// 
			// cmbLocation: the region names GetMessageMediaUrl and cmbLocation_SelectedIndexChanged_1 know
			// 
			this.cmbLocation.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cmbLocation.Items.AddRange(new object[] { "Australia", "New Zealand", "United States", "United States - Utah", "Canada", "United Kingdom", "Republic of Ireland", "Belgium", "France", "Germany", "Netherlands" });
			this.cmbLocation.Name = "cmbLocation";
			this.cmbLocation.Size = new Size(220, 21);
			this.cmbLocation.TabIndex = 0;
			this.cmbLocation.SelectedIndexChanged += new System.EventHandler(this.cmbLocation_SelectedIndexChanged_1);
			// 
			// pnlTrial: shown for the regions that offer a trial
			// 
			this.pnlTrial.Controls.Add(this.label2);
			this.pnlTrial.Controls.Add(this.txtEmail);
			this.pnlTrial.Controls.Add(this.btnValidateEmail);
			this.pnlTrial.Controls.Add(this.lnkTrial);
			this.pnlTrial.Controls.Add(this.lblTrialStatus);
			this.pnlTrial.Name = "pnlTrial";
			this.pnlTrial.Size = new Size(440, 58);
			this.pnlTrial.TabIndex = 1;
			this.pnlTrial.Visible = false;
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new Point(0, 7);
			this.label2.Name = "label2";
			this.label2.Text = "Email";
			// 
			// txtEmail
			// 
			this.txtEmail.Location = new Point(60, 4);
			this.txtEmail.Name = "txtEmail";
			this.txtEmail.Size = new Size(220, 20);
			this.txtEmail.TabIndex = 0;
			// 
			// btnValidateEmail
			// 
			this.btnValidateEmail.Location = new Point(290, 2);
			this.btnValidateEmail.Name = "btnValidateEmail";
			this.btnValidateEmail.Size = new Size(140, 25);
			this.btnValidateEmail.TabIndex = 1;
			this.btnValidateEmail.Text = "Create Trial Account";
			this.btnValidateEmail.Click += new System.EventHandler(this.btnValidateEmail_Click);
			// 
			// lnkTrial
			// 
			this.lnkTrial.AutoSize = true;
			this.lnkTrial.Location = new Point(0, 36);
			this.lnkTrial.Name = "lnkTrial";
			this.lnkTrial.TabIndex = 2;
			this.lnkTrial.Text = "Start a free trial";
			this.lnkTrial.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkTrial_LinkClicked);
			// 
			// lblTrialStatus
			// 
			this.lblTrialStatus.AutoSize = true;
			this.lblTrialStatus.Location = new Point(150, 36);
			this.lblTrialStatus.Name = "lblTrialStatus";
			this.lblTrialStatus.Visible = false;
			// 
			// pnlContactMM: shown for the other regions
			// 
			this.pnlContactMM.Controls.Add(this.lnkContactMM);
			this.pnlContactMM.Name = "pnlContactMM";
			this.pnlContactMM.Size = new Size(440, 24);
			this.pnlContactMM.TabIndex = 2;
			// 
			// lnkContactMM
			// 
			this.lnkContactMM.AutoSize = true;
			this.lnkContactMM.Location = new Point(0, 5);
			this.lnkContactMM.Name = "lnkContactMM";
			this.lnkContactMM.Text = "Contact MessageMedia";
			this.lnkContactMM.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkContactMM_LinkClicked);
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Name = "label3";
			this.label3.Text = "API key";
			// 
			// txtMMKey
			// 
			this.txtMMKey.Name = "txtMMKey";
			this.txtMMKey.Size = new Size(300, 20);
			this.txtMMKey.TabIndex = 3;
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Name = "label4";
			this.label4.Text = "API secret";
			// 
			// txtMMSecret
			// 
			this.txtMMSecret.Name = "txtMMSecret";
			this.txtMMSecret.Size = new Size(300, 20);
			this.txtMMSecret.TabIndex = 4;
			this.txtMMSecret.UseSystemPasswordChar = true;
			// 
			// lnkCreateKeys
			// 
			this.lnkCreateKeys.AutoSize = true;
			this.lnkCreateKeys.Name = "lnkCreateKeys";
			this.lnkCreateKeys.TabIndex = 5;
			this.lnkCreateKeys.Text = "Create API keys";
			this.lnkCreateKeys.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkCreateKeys_LinkClicked);
			// 
			// pnlPrivacyTerms: hidden once an account is connected
			// 
			this.pnlPrivacyTerms.Controls.Add(this.lnkNewAccount);
			this.pnlPrivacyTerms.Name = "pnlPrivacyTerms";
			this.pnlPrivacyTerms.Size = new Size(440, 24);
			this.pnlPrivacyTerms.TabIndex = 6;
			// 
			// lnkNewAccount
			// 
			this.lnkNewAccount.AutoSize = true;
			this.lnkNewAccount.Location = new Point(0, 5);
			this.lnkNewAccount.Name = "lnkNewAccount";
			this.lnkNewAccount.Text = "Sign up for a new account";
			this.lnkNewAccount.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkNewAccount_LinkClicked);
			// 
			// chkAutoReplies
			// 
			this.chkAutoReplies.AutoSize = true;
			this.chkAutoReplies.Name = "chkAutoReplies";
			this.chkAutoReplies.TabIndex = 7;
			this.chkAutoReplies.Text = "Check for replies automatically";
			// 
			// label5
			// 
			this.label5.AutoSize = true;
			this.label5.Name = "label5";
			this.label5.Text = "Minutes between checks";
			// 
			// numReplyWait
			// 
			this.numReplyWait.Maximum = new decimal(new int[] { 1440, 0, 0, 0 });
			this.numReplyWait.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
			this.numReplyWait.Name = "numReplyWait";
			this.numReplyWait.Size = new Size(60, 20);
			this.numReplyWait.TabIndex = 8;
			this.numReplyWait.Value = new decimal(new int[] { 5, 0, 0, 0 });
			// 
			// chkEmailReplies
			// 
			this.chkEmailReplies.AutoSize = true;
			this.chkEmailReplies.Name = "chkEmailReplies";
			this.chkEmailReplies.TabIndex = 9;
			this.chkEmailReplies.Text = "Email replies to me";
			this.chkEmailReplies.CheckedChanged += new System.EventHandler(this.chkEmailReplies_CheckedChanged);
			// 
			// chkIncludeOriginal: shown while chkEmailReplies is checked
			// 
			this.chkIncludeOriginal.AutoSize = true;
			this.chkIncludeOriginal.Name = "chkIncludeOriginal";
			this.chkIncludeOriginal.TabIndex = 10;
			this.chkIncludeOriginal.Text = "Include the original message";
			this.chkIncludeOriginal.Visible = false;
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Name = "label6";
			this.label6.Text = "Default template";
			// 
			// txtDefaultTemplate
			// 
			this.txtDefaultTemplate.Name = "txtDefaultTemplate";
			this.txtDefaultTemplate.Size = new Size(300, 20);
			this.txtDefaultTemplate.TabIndex = 11;
			// 
			// btnDefaultBrowse
			// 
			this.btnDefaultBrowse.Name = "btnDefaultBrowse";
			this.btnDefaultBrowse.Size = new Size(100, 25);
			this.btnDefaultBrowse.TabIndex = 12;
			this.btnDefaultBrowse.Text = "Browse...";
			this.btnDefaultBrowse.Click += new System.EventHandler(this.btnDefaultBrowse_Click);
			// 
			// btnTemplates_Edit
			// 
			this.btnTemplates_Edit.Name = "btnTemplates_Edit";
			this.btnTemplates_Edit.Size = new Size(140, 25);
			this.btnTemplates_Edit.TabIndex = 13;
			this.btnTemplates_Edit.Text = "Edit Templates...";
			this.btnTemplates_Edit.Click += new System.EventHandler(this.btnTemplates_Edit_Click);
			// 
			// btnSMSOptOut
			// 
			this.btnSMSOptOut.Name = "btnSMSOptOut";
			this.btnSMSOptOut.Size = new Size(200, 25);
			this.btnSMSOptOut.TabIndex = 14;
			this.btnSMSOptOut.Text = "Add SMS Opt-Out Field";
			this.btnSMSOptOut.Click += new System.EventHandler(this.btnSMSOptOut_Click);
			// 
			// lblOptOut
			// 
			this.lblOptOut.AutoSize = true;
			this.lblOptOut.Name = "lblOptOut";
			// 
			// btnLastSent
			// 
			this.btnLastSent.Name = "btnLastSent";
			this.btnLastSent.Size = new Size(200, 25);
			this.btnLastSent.TabIndex = 15;
			this.btnLastSent.Text = "Reset Last SMS Sent";
			this.btnLastSent.Click += new System.EventHandler(this.btnLastSent_Click);
			// 
			// lblLastSent
			// 
			this.lblLastSent.AutoSize = true;
			this.lblLastSent.Name = "lblLastSent";
			// 
			// btnLastReceived
			// 
			this.btnLastReceived.Name = "btnLastReceived";
			this.btnLastReceived.Size = new Size(200, 25);
			this.btnLastReceived.TabIndex = 16;
			this.btnLastReceived.Text = "Reset Last SMS Received";
			this.btnLastReceived.Click += new System.EventHandler(this.btnLastReceived_Click);
			// 
			// lblLastReceived
			// 
			this.lblLastReceived.AutoSize = true;
			this.lblLastReceived.Name = "lblLastReceived";
			// 
			// floHelp
			// 
			this.floHelp.Controls.Add(this.lnkUserGuide);
			this.floHelp.Controls.Add(this.lnkUserGuideFr);
			this.floHelp.Controls.Add(this.lnkActSupport);
			this.floHelp.Controls.Add(this.lnkActSupportFr);
			this.floHelp.Controls.Add(this.lnkActPhoneSupport);
			this.floHelp.Controls.Add(this.lnkActPhoneSupportFr);
			this.floHelp.Controls.Add(this.lnkMMSupport);
			this.floHelp.Controls.Add(this.lnkMMSupportFr);
			this.floHelp.Controls.Add(this.lnkDownload);
			this.floHelp.Controls.Add(this.lnkOpenLogs);
			this.floHelp.Dock = DockStyle.Fill;
			this.floHelp.FlowDirection = FlowDirection.TopDown;
			this.floHelp.Name = "floHelp";
			this.floHelp.Padding = new Padding(6);
			this.floHelp.WrapContents = false;
			// 
			// lnkUserGuide
			// 
			this.lnkUserGuide.AutoSize = true;
			this.lnkUserGuide.Margin = new Padding(3, 6, 3, 6);
			this.lnkUserGuide.Name = "lnkUserGuide";
			this.lnkUserGuide.Text = "Online help";
			this.lnkUserGuide.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkUserGuide_LinkClicked);
			// 
			// lnkUserGuideFr
			// 
			this.lnkUserGuideFr.AutoSize = true;
			this.lnkUserGuideFr.Margin = new Padding(3, 6, 3, 6);
			this.lnkUserGuideFr.Name = "lnkUserGuideFr";
			this.lnkUserGuideFr.Text = "User guide (French)";
			this.lnkUserGuideFr.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkUserGuide_LinkClicked_Fr);
			// 
			// lnkActSupport
			// 
			this.lnkActSupport.AutoSize = true;
			this.lnkActSupport.Margin = new Padding(3, 6, 3, 6);
			this.lnkActSupport.Name = "lnkActSupport";
			this.lnkActSupport.Text = "Act! support";
			this.lnkActSupport.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkActSupport_LinkClicked);
			// 
			// lnkActSupportFr
			// 
			this.lnkActSupportFr.AutoSize = true;
			this.lnkActSupportFr.Margin = new Padding(3, 6, 3, 6);
			this.lnkActSupportFr.Name = "lnkActSupportFr";
			this.lnkActSupportFr.Text = "Act! support (French)";
			this.lnkActSupportFr.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkActSupport_LinkClicked_Fr);
			// 
			// lnkActPhoneSupport
			// 
			this.lnkActPhoneSupport.AutoSize = true;
			this.lnkActPhoneSupport.Margin = new Padding(3, 6, 3, 6);
			this.lnkActPhoneSupport.Name = "lnkActPhoneSupport";
			this.lnkActPhoneSupport.Text = "Act! phone support";
			this.lnkActPhoneSupport.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkActPhoneSupport_LinkClicked);
			// 
			// lnkActPhoneSupportFr
			// 
			this.lnkActPhoneSupportFr.AutoSize = true;
			this.lnkActPhoneSupportFr.Margin = new Padding(3, 6, 3, 6);
			this.lnkActPhoneSupportFr.Name = "lnkActPhoneSupportFr";
			this.lnkActPhoneSupportFr.Text = "Act! phone support (French)";
			this.lnkActPhoneSupportFr.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkActPhoneSupport_LinkClicked_Fr);
			// 
			// lnkMMSupport
			// 
			this.lnkMMSupport.AutoSize = true;
			this.lnkMMSupport.Margin = new Padding(3, 6, 3, 6);
			this.lnkMMSupport.Name = "lnkMMSupport";
			this.lnkMMSupport.Text = "MessageMedia support";
			this.lnkMMSupport.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkMMSupport_LinkClicked);
			// 
			// lnkMMSupportFr
			// 
			this.lnkMMSupportFr.AutoSize = true;
			this.lnkMMSupportFr.Margin = new Padding(3, 6, 3, 6);
			this.lnkMMSupportFr.Name = "lnkMMSupportFr";
			this.lnkMMSupportFr.Text = "MessageMedia support (French)";
			this.lnkMMSupportFr.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkMMSupport_LinkClicked_Fr);
			// 
			// lnkDownload
			// 
			this.lnkDownload.AutoSize = true;
			this.lnkDownload.Margin = new Padding(3, 6, 3, 6);
			this.lnkDownload.Name = "lnkDownload";
			this.lnkDownload.Text = "Download the latest version";
			this.lnkDownload.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkDownload_LinkClicked);
			// 
			// lnkOpenLogs
			// 
			this.lnkOpenLogs.AutoSize = true;
			this.lnkOpenLogs.Margin = new Padding(3, 6, 3, 6);
			this.lnkOpenLogs.Name = "lnkOpenLogs";
			this.lnkOpenLogs.Text = "Open the log folder";
			this.lnkOpenLogs.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lnkOpenLogs_LinkClicked);
			// 
			// btnOK
			// 
			this.btnOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
			this.btnOK.Location = new Point(412, 516);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new Size(80, 25);
			this.btnOK.TabIndex = 1;
			this.btnOK.Text = "OK";
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// SMSConfigFrm
			// 
			this.AutoScaleDimensions = new SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.ClientSize = new Size(500, 550);
			this.Controls.Add(this.tabConfig);
			this.Controls.Add(this.btnOK);
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "SMSConfigFrm";
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.CenterScreen;
			this.Text = "SMS Settings";
			this.FormClosing += new FormClosingEventHandler(this.SMSConfigFrm_FormClosing);
			this.tabConfig.ResumeLayout(false);
			this.tabGetStarted.ResumeLayout(false);
			this.tabAccount.ResumeLayout(false);
			this.tabHelp.ResumeLayout(false);
			this.floGetStarted.ResumeLayout(false);
			this.floGetStarted.PerformLayout();
			this.floAccount.ResumeLayout(false);
			this.floAccount.PerformLayout();
			this.floHelp.ResumeLayout(false);
			this.floHelp.PerformLayout();
			this.pnlCreateAT.ResumeLayout(false);
			this.pnlCreateAT.PerformLayout();
			this.pnlATButton.ResumeLayout(false);
			this.pnlATPermissions.ResumeLayout(false);
			this.pnlATPermissions.PerformLayout();
			this.pnlGSPrivaycTerms.ResumeLayout(false);
			this.pnlGSPrivaycTerms.PerformLayout();
			this.pnlTrialButton.ResumeLayout(false);
			this.pnlInTrialDescription.ResumeLayout(false);
			this.pnlInTrialDescription.PerformLayout();
			this.pnlCreateTrialDescription.ResumeLayout(false);
			this.pnlCreateTrialDescription.PerformLayout();
			this.pnlTrial.ResumeLayout(false);
			this.pnlTrial.PerformLayout();
			this.pnlContactMM.ResumeLayout(false);
			this.pnlContactMM.PerformLayout();
			this.pnlPrivacyTerms.ResumeLayout(false);
			this.pnlPrivacyTerms.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.numReplyWait)).EndInit();
			this.ResumeLayout(false);
		}

		private TabControl tabConfig;
		private TabPage tabGetStarted;
		private TabPage tabAccount;
		private TabPage tabHelp;
		private FlowLayoutPanel floGetStarted;
		private FlowLayoutPanel floAccount;
		private FlowLayoutPanel floHelp;
		private Label lblProductDescription;
		private Label lblOne;
		private Panel pnlCreateAT;
		private Label lblATHeading;
		private Panel pnlATButton;
		private Button btnATCreate;
		private Panel pnlATPermissions;
		private Label lblATPermissions;
		private Panel pnlATCreated;
		private Label lblTwo;
		private Label lblDetails;
		private Label lblThree;
		private Panel pnlGSPrivaycTerms;
		private ComboBox cmbGSLocation;
		private LinkLabel lnkTerms;
		private LinkLabel lnkPrivacy;
		private Label lblGSTrialStatus;
		private Panel pnlTrialButton;
		private Button btnGSStartTrial;
		private Panel pnlInTrialDescription;
		private Label lblTrialReplies;
		private Panel pnlCreateTrialDescription;
		private Label lblMinutes;
		private Label lblRepliesPaid;
		private Label lblRepliesTrials;
		private LinkLabel linkLabel1;
		private LinkLabel linkLabel7;
		private Label label1;
		private ComboBox cmbLocation;
		private Panel pnlTrial;
		private Label label2;
		private TextBox txtEmail;
		private Button btnValidateEmail;
		private LinkLabel lnkTrial;
		private Label lblTrialStatus;
		private Panel pnlContactMM;
		private LinkLabel lnkContactMM;
		private Label label3;
		private TextBox txtMMKey;
		private Label label4;
		private TextBox txtMMSecret;
		private LinkLabel lnkCreateKeys;
		private Panel pnlPrivacyTerms;
		private LinkLabel lnkNewAccount;
		private CheckBox chkAutoReplies;
		private Label label5;
		private NumericUpDown numReplyWait;
		private CheckBox chkEmailReplies;
		private CheckBox chkIncludeOriginal;
		private Label label6;
		private TextBox txtDefaultTemplate;
		private Button btnDefaultBrowse;
		private Button btnTemplates_Edit;
		private Button btnSMSOptOut;
		private Label lblOptOut;
		private Button btnLastSent;
		private Label lblLastSent;
		private Button btnLastReceived;
		private Label lblLastReceived;
		private LinkLabel lnkUserGuide;
		private LinkLabel lnkUserGuideFr;
		private LinkLabel lnkActSupport;
		private LinkLabel lnkActSupportFr;
		private LinkLabel lnkActPhoneSupport;
		private LinkLabel lnkActPhoneSupportFr;
		private LinkLabel lnkMMSupport;
		private LinkLabel lnkMMSupportFr;
		private LinkLabel lnkDownload;
		private LinkLabel lnkOpenLogs;
		private Button btnOK;
	}
}
