using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmProjectSpec
    {
        private System.ComponentModel.IContainer components = null;
        private Label lblData;
        private TextBox txtData;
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
            this.lblData = new Label();
            this.txtData = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // lblData
            // 
            this.lblData.Location = new Point(12, 15);
            this.lblData.Size = new Size(80, 20);
            this.lblData.Text = "Data Path";
            // 
            // txtData
            // 
            this.txtData.Location = new Point(95, 12);
            this.txtData.Name = "txtData";
            this.txtData.Size = new Size(300, 20);
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Location = new Point(239, 45);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(320, 45);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Text = "Use Default";
            // 
            // frmProjectSpec
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(407, 80);
            this.Controls.AddRange(new Control[] { this.lblData, this.txtData, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmProjectSpec";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Project Specification Setup";
            this.Load += new System.EventHandler(this.frmProjectSpec_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
