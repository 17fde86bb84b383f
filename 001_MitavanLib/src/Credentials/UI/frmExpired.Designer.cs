using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmExpired
    {
        private System.ComponentModel.IContainer components = null;
        internal Label label6;
        internal Label label1;
        internal Button button1;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label6 = new Label();
            this.label1 = new Label();
            this.button1 = new Button();
            this.SuspendLayout();
            // 
            // label6
            // 
            this.label6.Font = new Font(this.Font.FontFamily, 12F, FontStyle.Bold);
            this.label6.Location = new Point(12, 12);
            this.label6.Name = "label6";
            this.label6.Size = new Size(300, 25);
            this.label6.Text = "License Expired";
            // 
            // label1
            // 
            this.label1.Location = new Point(12, 45);
            this.label1.Name = "label1";
            this.label1.Size = new Size(300, 40);
            this.label1.Text = "Your License Has Expired! Contact your company administrator to renew it.";
            // 
            // button1
            // 
            this.button1.DialogResult = DialogResult.OK;
            this.button1.Location = new Point(237, 95);
            this.button1.Name = "button1";
            this.button1.Size = new Size(75, 23);
            this.button1.Text = "Close";
            // 
            // frmExpired
            // 
            this.AcceptButton = this.button1;
            this.ClientSize = new Size(324, 130);
            this.Controls.AddRange(new Control[] { this.label6, this.label1, this.button1 });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmExpired";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "License Expired";
            this.ResumeLayout(false);
        }
    }
}
