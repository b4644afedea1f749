/*
 * Handles part of a form's UI. It saves the text editor's contents to a file the user picks and
 * reloads the field list when a checkbox toggles. Picture-box clicks pick one of five date-range
 * options and hide the range panels. Two comparers order contact field descriptors and database
 * field descriptors by display name, with nulls first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Net.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using Act.Framework;
using Act.Framework.Grouping;
using Act.Framework.Contacts;
using Act.Framework.ComponentModel;
using Act.Shared;
using Act.Shared.Collections;
using Act.Shared.Extensions;
using Act.Shared.Licensing;
using Act.Shared.Logging;
using Act.Shared.Windows.Forms;
using Act.UI;
namespace IxviVex
{
	internal partial class SMSform : Form
	{
		private void mnu_txt_save_Click(object sender, EventArgs e)
		{
			SaveFileDialog saveFileDialog = new SaveFileDialog();
			// DefaultExt only adds "html" when the typed name has no extension; the editor's raw
			// text is written either way.
			saveFileDialog.DefaultExt = "html";
			saveFileDialog.Title = "Save HTML Email File";
			if (saveFileDialog.ShowDialog() == DialogResult.OK)
			{
				TextWriter textWriter = new StreamWriter(saveFileDialog.FileName);
				textWriter.Write(this.mem_txt.Text);
				textWriter.Close();
			}
		}

		private void chk_displayall_CheckedChanged(object sender, EventArgs e)
		{
			// Rebuilds the list so it follows the new "display all" state.
			this.reloadFieldList();
		}

		private void cancelPicBox_Click(object sender, EventArgs e)
		{
			// Cancelling resets the splitter colour, selects the current range and hides all four
			// range panels.
			this.OpenSplitter.BackColor = SystemColors.Control;
			this.CurrentR.Checked = true;
			this.pnl_lastweek1.Visible = false;
			this.pnl_lastweek2.Visible = false;
			this.pnl_lastmonth1.Visible = false;
			this.pnl_lastmonth2.Visible = false;
		}

		/// <summary>
		/// Each range handler checks its own option and hides the other three panels, leaving its
		/// own panel's visibility as it was.
		/// </summary>
		private void lastWeek1PicBox_Click(object sender, EventArgs e)
		{
			this.OpenSplitter.BackColor = SystemColors.Control;
			this.LastWeek1.Checked = true;
			this.pnl_lastweek2.Visible = false;
			this.pnl_lastmonth1.Visible = false;
			this.pnl_lastmonth2.Visible = false;
		}

		private void lastWeek2PicBox_Click(object sender, EventArgs e)
		{
			this.OpenSplitter.BackColor = SystemColors.Control;
			this.LastWeek2.Checked = true;
			this.pnl_lastweek1.Visible = false;
			this.pnl_lastmonth1.Visible = false;
			this.pnl_lastmonth2.Visible = false;
		}

		private void lastMonthPicBox_Click(object sender, EventArgs e)
		{
			this.OpenSplitter.BackColor = SystemColors.Control;
			this.LastMonth1.Checked = true;
			this.pnl_lastweek1.Visible = false;
			this.pnl_lastweek2.Visible = false;
			this.pnl_lastmonth2.Visible = false;
		}

		private void lastMonth2PicBox_Click(object sender, EventArgs e)
		{
			this.OpenSplitter.BackColor = SystemColors.Control;
			this.LastMonth2.Checked = true;
			this.pnl_lastweek1.Visible = false;
			this.pnl_lastweek2.Visible = false;
			this.pnl_lastmonth1.Visible = false;
		}

		private void startTimePicker_ValueChanged(object sender, EventArgs e)
		{
		}

		private void endTimePicker_ValueChanged(object sender, EventArgs e)
		{
		}
	}
	internal class cfdSorter : IComparer<ContactFieldDescriptor>
	{
		public int Compare(ContactFieldDescriptor x, ContactFieldDescriptor y)
		{
			// A null descriptor sorts before any non-null one, and two nulls compare equal, so
			// lists holding nulls can be sorted.
			if (x == null && y != null)
			{
				return -1;
			}
			if (x != null && y == null)
			{
				return 1;
			}
			if (x == null && y == null)
			{
				return 0;
			}
			// The same instance compares equal without reading DisplayName.
			if (x == y)
			{
				return 0;
			}
			// String.CompareTo compares culture-sensitively, so "Address" sorts before "City".
			return x.DisplayName.CompareTo(y.DisplayName);
		}
	}
	internal class fdSorter : IComparer
	{
		int IComparer.Compare(object x, object y)
		{
			// A non-null element that is not a DBFieldDescriptor makes the cast throw
			// InvalidCastException; a null element casts to null.
			DBFieldDescriptor dbfieldDescriptor = (DBFieldDescriptor)x;
			DBFieldDescriptor dbfieldDescriptor2 = (DBFieldDescriptor)y;
			int result;
			if (dbfieldDescriptor == null && dbfieldDescriptor2 != null)
			{
				result = -1;
			}
			else if (dbfieldDescriptor != null && dbfieldDescriptor2 == null)
			{
				result = 1;
			}
			else if (dbfieldDescriptor == null && dbfieldDescriptor2 == null)
			{
				result = 0;
			}
			else if (dbfieldDescriptor == dbfieldDescriptor2)
			{
				result = 0;
			}
			else
			{
				// This uses the same null-first, display-name ordering as cfdSorter, through the
				// non-generic IComparer interface.
				result = dbfieldDescriptor.DisplayName.CompareTo(dbfieldDescriptor2.DisplayName);
			}
			return result;
		}
	}
}
