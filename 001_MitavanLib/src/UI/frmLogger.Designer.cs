using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.UI
{
    partial class frmLogger
    {
        private System.ComponentModel.IContainer components = null;
        internal TextBox txtMessage;
        internal TextBox txtComment;
        internal LinkLabel llblAttachment;
        private LinkLabel llblLog;
        private Button btnSend;
        private Button btnCancel;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.txtMessage = new TextBox();
            this.txtComment = new TextBox();
            this.llblAttachment = new LinkLabel();
            this.llblLog = new LinkLabel();
            this.btnSend = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // txtMessage
            // 
            this.txtMessage.Location = new Point(12, 12);
            this.txtMessage.Multiline = true;
            this.txtMessage.Name = "txtMessage";
            this.txtMessage.ReadOnly = true;
            this.txtMessage.ScrollBars = ScrollBars.Vertical;
            this.txtMessage.Size = new Size(420, 90);
            this.txtMessage.TabIndex = 0;
            // 
            // txtComment
            // 
            this.txtComment.Location = new Point(12, 110);
            this.txtComment.Multiline = true;
            this.txtComment.Name = "txtComment";
            this.txtComment.Size = new Size(420, 70);
            this.txtComment.TabIndex = 1;
            this.txtComment.Text = "What were you doing before this issue occurred?";
            // 
            // llblLog
            // 
            this.llblLog.AutoSize = true;
            this.llblLog.Location = new Point(12, 190);
            this.llblLog.Name = "llblLog";
            this.llblLog.TabIndex = 2;
            this.llblLog.Text = "View log";
            this.llblLog.LinkClicked += new LinkLabelLinkClickedEventHandler(this.llblLog_LinkClicked);
            // 
            // llblAttachment
            // 
            this.llblAttachment.AutoSize = true;
            this.llblAttachment.Location = new Point(90, 190);
            this.llblAttachment.Name = "llblAttachment";
            this.llblAttachment.TabIndex = 3;
            this.llblAttachment.LinkClicked += new LinkLabelLinkClickedEventHandler(this.llblAttachment_LinkClicked);
            // 
            // btnSend
            // 
            this.btnSend.DialogResult = DialogResult.OK;
            this.btnSend.Location = new Point(276, 215);
            this.btnSend.Name = "btnSend";
            this.btnSend.Size = new Size(75, 23);
            this.btnSend.TabIndex = 4;
            this.btnSend.Text = "Send";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(357, 215);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            // 
            // frmLogger
            // 
            this.AcceptButton = this.btnSend;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(444, 250);
            this.Controls.Add(this.txtMessage);
            this.Controls.Add(this.txtComment);
            this.Controls.Add(this.llblLog);
            this.Controls.Add(this.llblAttachment);
            this.Controls.Add(this.btnSend);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmLogger";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
