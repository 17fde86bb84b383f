using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.UI
{
    partial class frmSymbolChangeRequest
    {
        private System.ComponentModel.IContainer components = null;
        private Label lblMFG;
        private Label lblCAT;
        private Label lblPN;
        private Label lblIssue;
        private Label lblEmail;
        internal TextBox txtMFG;
        internal TextBox txtCAT;
        internal TextBox txtPN;
        internal ComboBox cboIssue;
        internal TextBox txtEmail;
        internal TextBox txtComments;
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
            this.lblMFG = new Label();
            this.lblCAT = new Label();
            this.lblPN = new Label();
            this.lblIssue = new Label();
            this.lblEmail = new Label();
            this.txtMFG = new TextBox();
            this.txtCAT = new TextBox();
            this.txtPN = new TextBox();
            this.cboIssue = new ComboBox();
            this.txtEmail = new TextBox();
            this.txtComments = new TextBox();
            this.btnSend = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // lblMFG
            // 
            this.lblMFG.Location = new Point(12, 15);
            this.lblMFG.Name = "lblMFG";
            this.lblMFG.Size = new Size(90, 16);
            this.lblMFG.Text = "Enterprise";
            // 
            // lblCAT
            // 
            this.lblCAT.Location = new Point(12, 41);
            this.lblCAT.Name = "lblCAT";
            this.lblCAT.Size = new Size(90, 16);
            this.lblCAT.Text = "Catalogue";
            // 
            // lblPN
            // 
            this.lblPN.Location = new Point(12, 67);
            this.lblPN.Name = "lblPN";
            this.lblPN.Size = new Size(90, 16);
            this.lblPN.Text = "Part number";
            // 
            // lblIssue
            // 
            this.lblIssue.Location = new Point(12, 93);
            this.lblIssue.Name = "lblIssue";
            this.lblIssue.Size = new Size(90, 16);
            this.lblIssue.Text = "Issue";
            // 
            // lblEmail
            // 
            this.lblEmail.Location = new Point(12, 119);
            this.lblEmail.Name = "lblEmail";
            this.lblEmail.Size = new Size(90, 16);
            this.lblEmail.Text = "E-mail";
            // 
            // txtMFG
            // 
            this.txtMFG.Location = new Point(108, 12);
            this.txtMFG.Name = "txtMFG";
            this.txtMFG.ReadOnly = true;
            this.txtMFG.Size = new Size(324, 20);
            this.txtMFG.TabIndex = 0;
            // 
            // txtCAT
            // 
            this.txtCAT.Location = new Point(108, 38);
            this.txtCAT.Name = "txtCAT";
            this.txtCAT.ReadOnly = true;
            this.txtCAT.Size = new Size(324, 20);
            this.txtCAT.TabIndex = 1;
            // 
            // txtPN
            // 
            this.txtPN.Location = new Point(108, 64);
            this.txtPN.Name = "txtPN";
            this.txtPN.ReadOnly = true;
            this.txtPN.Size = new Size(324, 20);
            this.txtPN.TabIndex = 2;
            // 
            // cboIssue
            // 
            this.cboIssue.Items.AddRange(new object[] { "Wrong symbol", "Missing symbol", "Wrong part data", "Other" });
            this.cboIssue.Location = new Point(108, 90);
            this.cboIssue.Name = "cboIssue";
            this.cboIssue.Size = new Size(324, 21);
            this.cboIssue.TabIndex = 3;
            // 
            // txtEmail
            // 
            this.txtEmail.Location = new Point(108, 116);
            this.txtEmail.Name = "txtEmail";
            this.txtEmail.Size = new Size(324, 20);
            this.txtEmail.TabIndex = 4;
            // 
            // txtComments
            // 
            this.txtComments.Location = new Point(12, 144);
            this.txtComments.Multiline = true;
            this.txtComments.Name = "txtComments";
            this.txtComments.Size = new Size(420, 70);
            this.txtComments.TabIndex = 5;
            this.txtComments.Text = "What were you doing before this issue occurred?";
            // 
            // btnSend
            // 
            this.btnSend.DialogResult = DialogResult.OK;
            this.btnSend.Location = new Point(276, 222);
            this.btnSend.Name = "btnSend";
            this.btnSend.Size = new Size(75, 23);
            this.btnSend.TabIndex = 6;
            this.btnSend.Text = "Send";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(357, 222);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "Cancel";
            // 
            // frmSymbolChangeRequest
            // 
            this.AcceptButton = this.btnSend;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(444, 257);
            this.Controls.Add(this.lblMFG);
            this.Controls.Add(this.lblCAT);
            this.Controls.Add(this.lblPN);
            this.Controls.Add(this.lblIssue);
            this.Controls.Add(this.lblEmail);
            this.Controls.Add(this.txtMFG);
            this.Controls.Add(this.txtCAT);
            this.Controls.Add(this.txtPN);
            this.Controls.Add(this.cboIssue);
            this.Controls.Add(this.txtEmail);
            this.Controls.Add(this.txtComments);
            this.Controls.Add(this.btnSend);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSymbolChangeRequest";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Report a part data problem";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
