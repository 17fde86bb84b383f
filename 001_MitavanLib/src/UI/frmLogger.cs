using System;
using System.Diagnostics;
using System.Windows.Forms;

namespace Mitavan.Lib.UI
{
    /// <summary>
    /// Error-report dialog: shows the message, opens the log or the attachment, takes a comment.
    /// OK sends the report.
    /// </summary>
    public partial class frmLogger : Form
    {
        private readonly string logFilePath;

        public frmLogger(string logFilePath)
        {
            InitializeComponent();
            this.logFilePath = logFilePath;
        }

        private void llblLog_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            Utilities.StartProcess(logFilePath);
        }

        private void llblAttachment_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            if (llblAttachment.Tag != null)
            {
                Utilities.StartProcess(llblAttachment.Tag.ToString());
            }
        }
    }
}
