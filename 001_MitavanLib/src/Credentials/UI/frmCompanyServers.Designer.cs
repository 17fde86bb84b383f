using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmCompanyServers
    {
        private System.ComponentModel.IContainer components = null;
        private Label lblServers;
        private Label lblData;
        internal ComboBox cboServers;
        internal TextBox txtData;
        private Button btnOK;
        private Button btnCancel;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblServers = new Label();
            this.lblData = new Label();
            this.cboServers = new ComboBox();
            this.txtData = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // lblServers
            // 
            this.lblServers.Location = new Point(12, 15);
            this.lblServers.Size = new Size(80, 20);
            this.lblServers.Text = "Server";
            // 
            // lblData
            // 
            this.lblData.Location = new Point(12, 45);
            this.lblData.Size = new Size(80, 20);
            this.lblData.Text = "Data Path";
            // 
            // cboServers
            // 
            this.cboServers.DropDownStyle = ComboBoxStyle.DropDownList;
            this.cboServers.Location = new Point(95, 12);
            this.cboServers.Name = "cboServers";
            this.cboServers.Size = new Size(300, 21);
            this.cboServers.SelectedIndexChanged += new System.EventHandler(this.cboServers_SelectedIndexChanged);
            // 
            // txtData
            // 
            this.txtData.Location = new Point(95, 42);
            this.txtData.Name = "txtData";
            this.txtData.Size = new Size(300, 20);
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Location = new Point(239, 75);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Text = "OK";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(320, 75);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Text = "Cancel";
            // 
            // frmCompanyServers
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(407, 110);
            this.Controls.AddRange(new Control[] { this.lblServers, this.lblData, this.cboServers, this.txtData, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmCompanyServers";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Company Servers";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
