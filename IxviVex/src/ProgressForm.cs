using System.Drawing;
using System.Windows.Forms;

namespace IxviVex
{
    /// <summary>
    /// A small window with a caption, a line of text and a progress bar of max steps.
    /// </summary>
    public class ProgressForm : Form
    {
        public ProgressBar progressbar;
        private Label lblText;

        public ProgressForm(string caption, string text, int max)
        {
            lblText = new Label { Text = text, Location = new Point(12, 12), Size = new Size(360, 20), AutoEllipsis = true };
            progressbar = new ProgressBar { Location = new Point(12, 40), Size = new Size(360, 23), Minimum = 0, Maximum = max, Step = 1 };
            Text = caption;
            ClientSize = new Size(384, 76);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ControlBox = false;
            ShowInTaskbar = false;
            Controls.Add(lblText);
            Controls.Add(progressbar);
        }

        /// <summary>
        /// Moves the bar one step and shows the text of the item being worked on.
        /// </summary>
        public void stepprogresbar(string text)
        {
            lblText.Text = text;
            progressbar.PerformStep();
            Refresh();
        }
    }
}
