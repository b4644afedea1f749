/*
 * Shows a message in a fixed-size, centred dialog with read-only, scrollable text above a single
 * OK button, which closes the form with DialogResult.OK when it is opened with ShowDialog.
 */
using System.Drawing;
using System.Windows.Forms;

namespace MessageBoxes.IxviVex
{
    /// <summary>
    /// A message with its title and a single OK button (no Cancel).
    /// </summary>
    public class ActPrompterNoCancel : Form
    {
        public ActPrompterNoCancel(string message, string title)
        {
            Text = title;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            MinimizeBox = MaximizeBox = false;
            ClientSize = new Size(420, 200);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            // The fill control is added first so that the bottom-docked button is laid out before
            // it and the text box takes only the space left over.
            Controls.Add(new TextBox { Text = message, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill });
            Controls.Add(ok);
            // Pressing Enter clicks OK.
            AcceptButton = ok;
        }
    }
}
