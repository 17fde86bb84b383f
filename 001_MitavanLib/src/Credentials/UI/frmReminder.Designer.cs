using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmReminder
    {
        private System.ComponentModel.IContainer components = null;
        private Label label1;
        internal Label label3;
        private Button button1;
        private Button button2;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label1 = new Label();
            this.label3 = new Label();
            this.button1 = new Button();
            this.button2 = new Button();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new Point(12, 12);
            this.label1.Size = new Size(300, 25);
            this.label1.Text = "Your License is Expiring. Contact your company administrator to renew it.";
            // 
            // label3
            // 
            this.label3.Font = new Font(this.Font.FontFamily, 12F, FontStyle.Bold);
            this.label3.Location = new Point(12, 45);
            this.label3.Name = "label3";
            this.label3.Size = new Size(300, 25);
            this.label3.Text = "0 Days Left";
            // 
            // button1
            // 
            this.button1.DialogResult = DialogResult.OK;
            this.button1.Location = new Point(106, 85);
            this.button1.Size = new Size(125, 23);
            this.button1.Text = "Remind Me Tomorrow";
            // 
            // button2
            // 
            this.button2.DialogResult = DialogResult.Cancel;
            this.button2.Location = new Point(237, 85);
            this.button2.Size = new Size(75, 23);
            this.button2.Text = "Close";
            // 
            // frmReminder
            // 
            this.AcceptButton = this.button1;
            this.CancelButton = this.button2;
            this.ClientSize = new Size(324, 120);
            this.Controls.AddRange(new Control[] { this.label1, this.label3, this.button1, this.button2 });
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmReminder";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "License Expiring";
            this.ResumeLayout(false);
        }
    }
}
