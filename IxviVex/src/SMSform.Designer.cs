namespace IxviVex
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    using Newtonsoft.Json;
    using System.Collections.Generic;
    using System.Net.Http;
    using Act.UI;
    using Label = System.Windows.Forms.Label;
    using ComboBox = System.Windows.Forms.ComboBox;
    using TextBox = System.Windows.Forms.TextBox;
    using Button = System.Windows.Forms.Button;
    using RadioButton = System.Windows.Forms.RadioButton;
    using ToolTip = System.Windows.Forms.ToolTip;
    using System.Dynamic;

    internal partial class SMSform : Form
    {
        void InitializeComponent()
        {
            label1 = new Label();
            rbContact = new RadioButton();
            rbLookup = new RadioButton();
            btnSend = new Button();
            btnCancel = new Button();
            lblOverLimit = new Label();
            chkOverrideLimit = new CheckBox();
            toolStrip1 = new ToolStrip();
            tsBtnOpen = new ToolStripButton();
            tsBtnSave = new ToolStripButton();
            lblTrial = new ToolStripLabel();
            panel2 = new Panel();
            cmbReplace = new ComboBox();
            pictureBox2 = new PictureBox();
            txtMessage = new RichTextBox();
            label6 = new Label();
            cmbPhoneField = new ComboBox();
            label5 = new Label();
            txtReplyEmail = new TextBox();
            panel1 = new Panel();
            lblCount = new Label();
            label3 = new Label();
            toolStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(pictureBox2)).BeginInit();
            SuspendLayout();
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new Point(5, 219);
            label1.Name = "label1";
            label1.Size = new Size(163, 13);
            label1.TabIndex = 28;
            label1.Text = "Message...maximum of 160 chars.";
            // 
            // rbContact
            // 
            rbContact.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            rbContact.AutoSize = true;
            rbContact.Checked = true;
            rbContact.Location = new Point(68, 29);
            rbContact.Name = "rbContact";
            rbContact.Size = new Size(511, 19);
            rbContact.TabIndex = 1;
            rbContact.TabStop = true;
            rbContact.Text = "Send Message to the same Contact";
            // 
            // rbLookup
            // 
            rbLookup.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            rbLookup.AutoSize = true;
            rbLookup.Location = new Point(68, 53);
            rbLookup.Name = "rbLookup";
            rbLookup.Size = new Size(243, 19);
            rbLookup.TabIndex = 0;
            rbLookup.Text = "Send Message to another Contact";
            rbLookup.CheckedChanged += new EventHandler(rbLookup_CheckedChanged);
            // 
            // btnSend
            // 
            btnSend.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnSend.Location = new Point(382, 302);
            btnSend.Name = "btnSend";
            btnSend.Size = new Size(96, 24);
            btnSend.TabIndex = 6;
            btnSend.Text = "Send SMS";
            btnSend.Click += new EventHandler(btnSend_Click);
            // 
            // btnCancel
            // 
            btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnCancel.Location = new Point(483, 302);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(96, 24);
            btnCancel.TabIndex = 7;
            btnCancel.Text = "&Cancel";
            btnCancel.Click += new EventHandler(btnCancel_Click);
            // 
            // lblOverLimit
            // 
            lblOverLimit.AutoSize = true;
            lblOverLimit.Location = new Point(317, 56);
            lblOverLimit.Name = "lblOverLimit";
            lblOverLimit.Size = new Size(123, 13);
            lblOverLimit.TabIndex = 26;
            lblOverLimit.Text = "Contact over daily limit.";
            // 
            // chkOverrideLimit
            // 
            chkOverrideLimit.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            chkOverrideLimit.AutoSize = true;
            chkOverrideLimit.Location = new Point(489, 54);
            chkOverrideLimit.Name = "chkOverrideLimit";
            chkOverrideLimit.Size = new Size(90, 17);
            chkOverrideLimit.TabIndex = 27;
            chkOverrideLimit.Text = "Override limit?";
            chkOverrideLimit.UseVisualStyleBackColor = true;
            chkOverrideLimit.CheckedChanged += new EventHandler(chkOverrideLimit_CheckedChanged);
            // 
            // toolStrip1
            // 
            toolStrip1.BackColor = SystemColors.ControlLight;
            toolStrip1.Items.AddRange(new ToolStripItem[] { tsBtnOpen, tsBtnSave, lblTrial });
            toolStrip1.Location = new Point(0, 0);
            toolStrip1.Name = "toolStrip1";
            toolStrip1.Size = new Size(585, 25);
            toolStrip1.TabIndex = 17;
            toolStrip1.Text = "toolStrip1";
            // 
            // tsBtnOpen
            // 
            tsBtnOpen.DisplayStyle = ToolStripItemDisplayStyle.Image;
            tsBtnOpen.Image = Properties.Resources.open;
            tsBtnOpen.ImageTransparentColor = Color.Magenta;
            tsBtnOpen.Name = "tsBtnOpen";
            tsBtnOpen.Size = new Size(23, 22);
            tsBtnOpen.Text = "Open";
            tsBtnOpen.ToolTipText = "Open Message";
            tsBtnOpen.Click += new EventHandler(tsBtnOpen_Click);
            // 
            // tsBtnSave
            // 
            tsBtnSave.DisplayStyle = ToolStripItemDisplayStyle.Image;
            tsBtnSave.Image = Properties.Resources.save;
            tsBtnSave.ImageTransparentColor = Color.Magenta;
            tsBtnSave.Name = "tsBtnSave";
            tsBtnSave.Size = new Size(23, 22);
            tsBtnSave.Text = "Save";
            tsBtnSave.ToolTipText = "Save Message";
            tsBtnSave.Click += new EventHandler(tsBtnSave_Click);
            // 
            // lblTrial
            // 
            lblTrial.Alignment = ToolStripItemAlignment.Right;
            lblTrial.Font = new Font("Arial", 6.75F, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblTrial.Name = "lblTrial";
            lblTrial.Size = new Size(56, 22);
            lblTrial.Text = "toolStripLabel1";
            // 
            // panel2
            // 
            panel2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            panel2.BorderStyle = BorderStyle.FixedSingle;
            panel2.Location = new Point(5, 239);
            panel2.Name = "panel2";
            panel2.Size = new Size(574, 1);
            panel2.TabIndex = 22;
            // 
            // cmbReplace
            // 
            cmbReplace.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            cmbReplace.FormattingEnabled = true;
            cmbReplace.Location = new Point(68, 31);
            cmbReplace.Name = "cmbReplace";
            cmbReplace.Size = new Size(511, 21);
            cmbReplace.TabIndex = 23;
            // 
            // pictureBox2
            // 
            pictureBox2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            pictureBox2.BackColor = Color.Transparent;
            pictureBox2.Image = Properties.Resources.actlogo;
            pictureBox2.Location = new Point(5, 302);
            pictureBox2.Name = "pictureBox2";
            pictureBox2.Size = new Size(136, 28);
            pictureBox2.SizeMode = PictureBoxSizeMode.Zoom;
            pictureBox2.TabIndex = 24;
            pictureBox2.TabStop = false;
            // 
            // txtMessage
            // 
            txtMessage.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            txtMessage.BorderStyle = BorderStyle.None;
            txtMessage.Location = new Point(5, 107);
            txtMessage.Name = "txtMessage";
            txtMessage.Size = new Size(574, 105);
            txtMessage.TabIndex = 25;
            txtMessage.Text = "";
            // 
            // label6
            // 
            label6.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label6.Location = new Point(2, 248);
            label6.Name = "label6";
            label6.Size = new Size(96, 21);
            label6.TabIndex = 19;
            label6.Text = "Phone Field : ";
            label6.TextAlign = ContentAlignment.MiddleRight;
            // 
            // cmbPhoneField
            // 
            cmbPhoneField.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            cmbPhoneField.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbPhoneField.Items.AddRange(new object[] { "Mobile Phone", "Telephone" });
            cmbPhoneField.Location = new Point(104, 249);
            cmbPhoneField.Name = "cmbPhoneField";
            cmbPhoneField.Size = new Size(475, 21);
            cmbPhoneField.TabIndex = 18;
            // 
            // label5
            // 
            label5.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label5.Location = new Point(2, 275);
            label5.Name = "label5";
            label5.Size = new Size(96, 20);
            label5.TabIndex = 14;
            label5.Text = "Reply Email :";
            label5.TextAlign = ContentAlignment.MiddleRight;
            label5.Visible = false;
            // 
            // txtReplyEmail
            // 
            txtReplyEmail.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            txtReplyEmail.Location = new Point(104, 276);
            txtReplyEmail.Name = "txtReplyEmail";
            txtReplyEmail.Size = new Size(475, 20);
            txtReplyEmail.TabIndex = 15;
            txtReplyEmail.Visible = false;
            // 
            // panel1
            // 
            panel1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            panel1.BorderStyle = BorderStyle.FixedSingle;
            panel1.Location = new Point(8, 80);
            panel1.Name = "panel1";
            panel1.Size = new Size(571, 1);
            panel1.TabIndex = 21;
            // 
            // lblCount
            // 
            lblCount.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblCount.Location = new Point(5, 88);
            lblCount.Name = "lblCount";
            lblCount.Size = new Size(574, 16);
            lblCount.TabIndex = 16;
            lblCount.Text = "Character Count:";
            lblCount.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // label3
            // 
            label3.AutoSize = true;
            label3.Location = new Point(8, 32);
            label3.Name = "label3";
            label3.Size = new Size(54, 13);
            label3.TabIndex = 20;
            label3.Text = "Contacts :";
            // 
            // SMSform
            // 
            AutoScaleBaseSize = new Size(5, 13);
            ClientSize = new Size(585, 338);
            Controls.Add(label1);
            Controls.Add(chkOverrideLimit);
            Controls.Add(lblOverLimit);
            Controls.Add(txtMessage);
            Controls.Add(pictureBox2);
            Controls.Add(cmbReplace);
            Controls.Add(panel2);
            Controls.Add(panel1);
            Controls.Add(label3);
            Controls.Add(label6);
            Controls.Add(cmbPhoneField);
            Controls.Add(toolStrip1);
            Controls.Add(lblCount);
            Controls.Add(txtReplyEmail);
            Controls.Add(label5);
            Controls.Add(btnCancel);
            Controls.Add(btnSend);
            Controls.Add(rbContact);
            Controls.Add(rbLookup);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SMSform";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Send SMS";
            FormClosing += new FormClosingEventHandler(SMSform_FormClosing);
            Load += new EventHandler(SMSform_Load);
            toolStrip1.ResumeLayout(false);
            toolStrip1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(pictureBox2)).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        internal Label label1;
        internal RadioButton rbContact;
        internal RadioButton rbLookup;
        internal Button btnSend;
        internal Button btnCancel;
        internal Label lblOverLimit;
        internal CheckBox chkOverrideLimit;
        internal ToolStrip toolStrip1;
        internal ToolStripButton tsBtnOpen;
        internal ToolStripButton tsBtnSave;
        internal ToolStripLabel lblTrial;
        internal Panel panel2;
        internal ComboBox cmbReplace;
        internal PictureBox pictureBox2;
        internal RichTextBox txtMessage;
        internal Label label6;
        internal ComboBox cmbPhoneField;
        internal Label label5;
        internal TextBox txtReplyEmail;
        internal Panel panel1;
        internal Label lblCount;
        internal Label label3;
    }
}
