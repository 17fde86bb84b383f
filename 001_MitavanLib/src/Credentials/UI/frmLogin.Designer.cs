using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmLogin
    {
        private System.ComponentModel.IContainer components = null;
        private Label lblUN;
        private Label lblPW;
        internal TextBox txtUN;
        internal TextBox txtPW;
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
            this.lblUN = new Label();
            this.lblPW = new Label();
            this.txtUN = new TextBox();
            this.txtPW = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // lblUN
            // 
            this.lblUN.Location = new Point(12, 15);
            this.lblUN.Size = new Size(80, 20);
            this.lblUN.Text = "Email";
            // 
            // lblPW
            // 
            this.lblPW.Location = new Point(12, 45);
            this.lblPW.Size = new Size(80, 20);
            this.lblPW.Text = "Password";
            // 
            // txtUN
            // 
            this.txtUN.Location = new Point(95, 12);
            this.txtUN.Name = "txtUN";
            this.txtUN.Size = new Size(220, 20);
            // 
            // txtPW
            // 
            this.txtPW.Location = new Point(95, 42);
            this.txtPW.Name = "txtPW";
            this.txtPW.Size = new Size(220, 20);
            this.txtPW.UseSystemPasswordChar = true;
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = DialogResult.OK;
            this.btnOK.Location = new Point(159, 75);
            this.btnOK.Size = new Size(75, 23);
            this.btnOK.Text = "Sign In";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(240, 75);
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.Text = "Cancel";
            // 
            // frmLogin
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(327, 110);
            this.Controls.AddRange(new Control[] { this.lblUN, this.lblPW, this.txtUN, this.txtPW, this.btnOK, this.btnCancel });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmLogin";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "PMAccess Sign In";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
