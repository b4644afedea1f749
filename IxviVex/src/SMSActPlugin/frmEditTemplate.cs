/*
 * Provides a dialog for writing SMS template text, saved as .sms files under
 * actclass.templatepath, with field placeholders inserted from a list. Choosing a Field Type fills
 * cmbFD with Act contact fields, and Insert Field pastes a bracketed token into richTextBox1.
 * Every text change sets beenEdited, and New, Open and a user close then go through saveTemplate.
 * saveTemplate uses isNew to pick between a Save As dialog (saveNewTemplate) and overwriting
 * SavedTemplate (saveExistingTemplate).
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;

namespace SMSActPlugin
{
	internal class frmEditTemplate : Form
	{
		/// <summary>
		/// Supplies templatepath for the file dialogs and actfwk, which provides the contact field
		/// descriptors.
		/// </summary>
		private IxviVex.ActLibrary actclass;

        private ToolStrip toolStrip1;
        private ToolStripButton tsBtnOpen;
        private ToolStripButton tsBtnNew;
        private Button btnInsertField;
        private Label label1;
        private ComboBox cmbFD;
        private Label label2;
        private ComboBox cmbType;
        private RichTextBox richTextBox1;
        private ToolStripSplitButton tsBtnSave;
        private ToolStripMenuItem tsBtnSaveAs;
        private Label label3;

        /// <summary>
        /// Stays true until a file is opened or saved, so Save shows the Save As dialog instead of
        /// overwriting a path.
        /// </summary>
        private bool isNew = true;
        /// <summary>
        /// Path of the file last opened or saved, readable from outside the form; it stays empty
        /// until one of those happens.
        /// </summary>
        public string SavedTemplate = string.Empty;
        private string[] ActivityFields = new string[] { "Details", "Duration", "End Date", "End Time", "Location", "Priority", "Regarding", "Scheduled By", "Scheduled For", "Scheduled With", "Start Date", "Start Time", "UTC Offset", "Timezone", "Timezone Fullname", "Time and Duration String", "Time String", "Type" };

        private System.ComponentModel.IContainer components = null;

        public frmEditTemplate(IxviVex.ActLibrary _ActClass)
        {
            this.actclass = _ActClass;
            InitializeComponent();
        }

		private void frmEditTemplate_Load(object sender, EventArgs e)
		{
			// Index 0 is "Contact", and setting it raises SelectedIndexChanged, which fills cmbFD
			// before the user sees the form.
			cmbType.SelectedIndex = 0;
		}

		private void btnClose_Click(object sender, System.EventArgs e)
		{				
			
			if (isNew)
			{
				// a message about the template has already been given (if unsaved)
			}
			else
			{
				// not new - but has been edited - save on close
				if (beenEdited)
				{
					saveTemplate();
				}
			}
			Close();
		}

		private void btnInsertField_Click(object sender, System.EventArgs e)
		{
			// make sure there is a field to insert
			if (cmbFD.SelectedItem != null)
			{
                // get the current field selection
                string s = cmbFD.Text;
                // Phone fields are listed a second time with this suffix, and the token marks that
                // variant with a trailing "#".
                if (!string.IsNullOrWhiteSpace(s) && s.EndsWith(" (Numbers Only)"))
                    s = s.Replace(" (Numbers Only)", "#");
                // The token is the first letter of the field type plus the field name, so
                // "Contact" with "Mobile Phone (Numbers Only)" gives "[C:Mobile Phone#]". It goes
                // through the clipboard, replacing what was there, so Paste inserts it at the
                // caret.
                Clipboard.SetText(string.Format("[{0}:{1}]", cmbType.Text[0], s));
                richTextBox1.Paste();
			}
		}

		private void tsBtnOpen_Click(object sender, EventArgs e)
		{
            if (beenEdited)
            {
                saveTemplate();
            }
            OpenFileDialog opf = new OpenFileDialog();
            opf.InitialDirectory = actclass.templatepath;
            opf.Filter = "PrinoLio! Templates|*.sms";
            if (opf.ShowDialog() == DialogResult.OK)
            {
                System.IO.StreamReader tr = new System.IO.StreamReader(opf.FileName);
                richTextBox1.Text = tr.ReadToEnd();
                tr.Close();
                isNew = false;
                // Loading the file into richTextBox1 raised TextChanged and set the flag, so it is
                // cleared after the load.
                beenEdited = false;
                SavedTemplate = opf.FileName;
                System.IO.FileInfo fi = new System.IO.FileInfo(opf.FileName);
                Text = "PrinoLio! - " + fi.Name;
            }
		}

		private void tsBtnNew_Click(object sender, EventArgs e)
		{
			// Only asks when there are edits, and keeps the current text if the user cancels or
			// the save does not happen.
			if (beenEdited && !saveTemplate())
				return;
			isNew = true;
			richTextBox1.Text = string.Empty;
			// Clearing the box raised TextChanged, so the flag is reset after it.
			beenEdited = false;
            Text = "PrinoLio! - New Template";
		}

        private void saveNewTemplate()
        {
            SaveFileDialog sfd = new SaveFileDialog();
            sfd.InitialDirectory = actclass.templatepath;
            sfd.DefaultExt = ".sms";
            sfd.Filter = "PrinoLio! Templates|*.sms";
            if (sfd.ShowDialog() == DialogResult.OK)
            {
                // Opening with append set to false replaces any existing file with the current
                // text.
                System.IO.StreamWriter tw = new System.IO.StreamWriter(sfd.FileName, false);
                tw.Write(richTextBox1.Text);
                tw.Close();
                isNew = false;
                beenEdited = false;
                SavedTemplate = sfd.FileName;
                System.IO.FileInfo fi = new System.IO.FileInfo(sfd.FileName);
                Text = "PrinoLio! - " + fi.Name;
            }
        }

		/// <summary>
		/// Returns false when the user picks Cancel, or picks Yes and the template is not then
		/// saved (for example, the Save As dialog is cancelled). No returns true.
		/// </summary>
		private bool saveTemplate()
		{
			DialogResult dr = MessageBox.Show("The current template has been modified.  Save template?", "PrinoLio! - Save Template", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
			if (dr == DialogResult.Yes)
			{
				if (isNew) 
					saveNewTemplate();
				else 
					saveExistingTemplate();
				return !beenEdited;
			}
			else if (dr == DialogResult.No)
				return true;
			else
				return false;	// cancel
		}

        private void saveExistingTemplate()
        {
            System.IO.StreamWriter tw = new System.IO.StreamWriter(SavedTemplate, false);
            tw.Write(richTextBox1.Text);
            tw.Close();
            beenEdited = false;
        }

		private void tsBtnSave_ButtonClick(object sender, EventArgs e)
		{
			if (isNew)
			{
				saveNewTemplate();
			}
			else
			{
				saveExistingTemplate();
			}
		}

		private void tsBtnSaveAs_Click(object sender, EventArgs e)
		{
			saveNewTemplate();
		}

		private void cmbType_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Cleared first so that switching type does not mix the two field lists.
			cmbFD.Items.Clear();
			if (cmbType.Text == "Activity")
			{
                foreach (string x in ActivityFields)
                {
                    if (!string.IsNullOrEmpty(x))
                    {
                        cmbFD.Items.Add(x);
                    }
                }
				cmbFD.DisplayMember = string.Empty;
				cmbFD.Sorted = true;
				cmbFD.SelectedIndex = 6;
			}
			else
			{
                Act.Framework.Contacts.ContactFieldDescriptor[] fieldlist = actclass.actfwk.Contacts.GetContactFieldDescriptors();
                Act.Framework.Contacts.ContactFieldDescriptor dispfieldname = null;
                foreach (Act.Framework.Contacts.ContactFieldDescriptor cfd in fieldlist)
                {
                    // Phone-type fields get an extra "(Numbers Only)" entry next to their plain
                    // entry.
                    if (cfd.ACTFieldType == Act.Framework.Database.FieldDataType.Phone)
                        cmbFD.Items.Add(new IxviVex.ListItem(cfd.DisplayName + " (Numbers Only)", cfd));
                    int index = cmbFD.Items.Add(new IxviVex.ListItem(cfd.DisplayName, cfd));
                    // The FIRSTNAME column is remembered so that it can be preselected once the
                    // list is sorted.
                    if (cfd.ColumnName == "FIRSTNAME")
                        dispfieldname = cfd;
                }
				// These names must match properties of IxviVex.ListItem, and cmbFD.Text then shows
				// the display name that btnInsertField_Click puts into the token.
				cmbFD.DisplayMember = "Display";
				cmbFD.ValueMember = "Val";
				// Sorting reorders the items, so the index returned by Add no longer applies and
				// the selection is found by its display text instead.
				cmbFD.Sorted = true;
                if (dispfieldname != null)
                    cmbFD.SelectedIndex = cmbFD.FindString(dispfieldname.DisplayName);
                else
                    cmbFD.SelectedIndex = 0;
			}
		}

		private bool beenEdited = false;
		
		private void frmEditTemplate_FormClosing(object sender, FormClosingEventArgs e)
		{
			// Only a close started by the user prompts; closes from code or from Windows skip the
			// save question.
			if (e.CloseReason == CloseReason.UserClosing)
			{
                if (beenEdited)
                {
                    // saveTemplate returns false for Cancel or when a chosen save did not happen.
                    // In that case the close is aborted, so the user keeps editing.
                    if (!saveTemplate())        // clicked Cancel to close box
                        e.Cancel = true;

                }
            }
		}

		private void richTextBox1_TextChanged(object sender, EventArgs e)
		{
			// Programmatic Text changes also land here, which is why loads and clears reset the
			// flag afterwards.
			beenEdited = true;
		}

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the layout and wires every event handler. cmbType holds only "Contact" and "My
        /// Record", whose first letters become token prefixes.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmEditTemplate));
            this.toolStrip1 = new ToolStrip();
            this.tsBtnNew = new ToolStripButton();
            this.tsBtnOpen = new ToolStripButton();
            this.tsBtnSave = new ToolStripSplitButton();
            this.tsBtnSaveAs = new ToolStripMenuItem();
            this.richTextBox1 = new RichTextBox();
            this.label2 = new Label();
            this.cmbType = new ComboBox();
            this.btnInsertField = new Button();
            this.label1 = new Label();
            this.cmbFD = new ComboBox();
            this.label3 = new Label();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStrip1
            // 
            this.toolStrip1.AutoSize = false;
            this.toolStrip1.ImageScalingSize = new Size(24, 24);
            this.toolStrip1.Items.AddRange(new ToolStripItem[] { this.tsBtnNew, this.tsBtnOpen, this.tsBtnSave });
            this.toolStrip1.Location = new Point(0, 0);
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.RenderMode = ToolStripRenderMode.System;
            this.toolStrip1.Size = new Size(498, 31);
            this.toolStrip1.Stretch = true;
            this.toolStrip1.TabIndex = 0;
            this.toolStrip1.Text = "toolStrip1";
            // 
            // tsBtnNew
            // 
            this.tsBtnNew.DisplayStyle = ToolStripItemDisplayStyle.Image;
            this.tsBtnNew.Image = (Image)resources.GetObject("tsBtnNew.Image");
            this.tsBtnNew.ImageScaling = ToolStripItemImageScaling.None;
            this.tsBtnNew.ImageTransparentColor = Color.Magenta;
            this.tsBtnNew.Name = "tsBtnNew";
            this.tsBtnNew.Size = new Size(28, 28);
            this.tsBtnNew.Text = "New Template";
            this.tsBtnNew.ToolTipText = "Create a new blank template";
            this.tsBtnNew.Click += new EventHandler(this.tsBtnNew_Click);
            // 
            // tsBtnOpen
            // 
            this.tsBtnOpen.DisplayStyle = ToolStripItemDisplayStyle.Image;
            this.tsBtnOpen.Image = (Image)resources.GetObject("tsBtnOpen.Image");
            this.tsBtnOpen.ImageScaling = ToolStripItemImageScaling.None;
            this.tsBtnOpen.ImageTransparentColor = Color.Magenta;
            this.tsBtnOpen.Name = "tsBtnOpen";
            this.tsBtnOpen.Size = new Size(28, 28);
            this.tsBtnOpen.Text = "Open Template";
            this.tsBtnOpen.ToolTipText = "Open an existing template";
            this.tsBtnOpen.Click += new EventHandler(this.tsBtnOpen_Click);
            // 
            // tsBtnSave
            // 
            this.tsBtnSave.DisplayStyle = ToolStripItemDisplayStyle.Image;
            this.tsBtnSave.DropDownItems.AddRange(new ToolStripItem[] { this.tsBtnSaveAs });
            this.tsBtnSave.Image = (Image)resources.GetObject("tsBtnSave.Image");
            this.tsBtnSave.ImageTransparentColor = Color.Magenta;
            this.tsBtnSave.Name = "tsBtnSave";
            this.tsBtnSave.Size = new Size(40, 28);
            this.tsBtnSave.Text = "Save Template";
            this.tsBtnSave.ToolTipText = "Save Template";
            this.tsBtnSave.ButtonClick += new EventHandler(this.tsBtnSave_ButtonClick);
            // 
            // tsBtnSaveAs
            // 
            this.tsBtnSaveAs.Name = "tsBtnSaveAs";
            this.tsBtnSaveAs.Size = new Size(114, 22);
            this.tsBtnSaveAs.Text = "Save As";
            this.tsBtnSaveAs.ToolTipText = "Save template as a new file";
            this.tsBtnSaveAs.Click += new EventHandler(this.tsBtnSaveAs_Click);
            // 
            // richTextBox1
            // 
            this.richTextBox1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.richTextBox1.BackColor = Color.White;
            this.richTextBox1.BorderStyle = BorderStyle.FixedSingle;
            this.richTextBox1.Location = new Point(16, 167);
            this.richTextBox1.Name = "richTextBox1";
            this.richTextBox1.Size = new Size(470, 100);
            this.richTextBox1.TabIndex = 6;
            this.richTextBox1.Text = "";
            this.richTextBox1.TextChanged += new EventHandler(this.richTextBox1_TextChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new Point(16, 42);
            this.label2.Name = "label2";
            this.label2.Size = new Size(56, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Field Type";
            // 
            // cmbType
            // 
            this.cmbType.BackColor = Color.White;
            this.cmbType.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbType.FormattingEnabled = true;
            this.cmbType.Items.AddRange(new object[] { "Contact", "My Record" });
            this.cmbType.Location = new Point(16, 60);
            this.cmbType.Name = "cmbType";
            this.cmbType.Size = new Size(464, 21);
            this.cmbType.TabIndex = 4;
            this.cmbType.SelectedIndexChanged += new EventHandler(this.cmbType_SelectedIndexChanged);
            // 
            // btnInsertField
            // 
            this.btnInsertField.Location = new Point(16, 138);
            this.btnInsertField.Name = "btnInsertField";
            this.btnInsertField.Size = new Size(75, 23);
            this.btnInsertField.TabIndex = 3;
            this.btnInsertField.Text = "Insert Field";
            this.btnInsertField.UseVisualStyleBackColor = false;
            this.btnInsertField.Click += new EventHandler(this.btnInsertField_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(16, 93);
            this.label1.Name = "label1";
            this.label1.Size = new Size(34, 13);
            this.label1.TabIndex = 2;
            this.label1.Text = "Fields";
            // 
            // cmbFD
            // 
            this.cmbFD.AutoCompleteMode = AutoCompleteMode.SuggestAppend;
            this.cmbFD.AutoCompleteSource = AutoCompleteSource.ListItems;
            this.cmbFD.BackColor = Color.White;
            this.cmbFD.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cmbFD.FormattingEnabled = true;
            this.cmbFD.Location = new Point(16, 111);
            this.cmbFD.Name = "cmbFD";
            this.cmbFD.Size = new Size(464, 21);
            this.cmbFD.TabIndex = 1;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new Point(16, 270);
            this.label3.Name = "label3";
            this.label3.Size = new Size(163, 13);
            this.label3.TabIndex = 29;
            this.label3.Text = "To use emoji press ⊞ + period (.) ";
            // 
            // frmEditTemplate
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.Control;
            this.ClientSize = new Size(498, 294);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.toolStrip1);
            this.Controls.Add(this.richTextBox1);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.cmbType);
            this.Controls.Add(this.btnInsertField);
            this.Controls.Add(this.cmbFD);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "frmEditTemplate";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Manage Templates";
            this.FormClosing += new FormClosingEventHandler(this.frmEditTemplate_FormClosing);
            this.Load += new EventHandler(this.frmEditTemplate_Load);
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
	}
}
