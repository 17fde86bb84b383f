using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmProfile
    {
        private System.ComponentModel.IContainer components = null;
        private PictureBox picPhoto;
        private Label lblName;
        private Label lblEmail;
        private Label lblSoftware;
        private Button btnLogout;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.picPhoto = new PictureBox();
            this.lblName = new Label();
            this.lblEmail = new Label();
            this.lblSoftware = new Label();
            this.btnLogout = new Button();
            ((System.ComponentModel.ISupportInitialize)this.picPhoto).BeginInit();
            this.SuspendLayout();
            // 
            // picPhoto
            // 
            this.picPhoto.Location = new Point(12, 12);
            this.picPhoto.Name = "picPhoto";
            this.picPhoto.Size = new Size(64, 64);
            this.picPhoto.SizeMode = PictureBoxSizeMode.StretchImage;
            // 
            // lblName
            // 
            this.lblName.AutoEllipsis = true;
            this.lblName.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold);
            this.lblName.Location = new Point(88, 14);
            this.lblName.Name = "lblName";
            this.lblName.Size = new Size(200, 18);
            // 
            // lblEmail
            // 
            this.lblEmail.AutoEllipsis = true;
            this.lblEmail.Location = new Point(88, 36);
            this.lblEmail.Name = "lblEmail";
            this.lblEmail.Size = new Size(200, 16);
            // 
            // lblSoftware
            // 
            this.lblSoftware.AutoEllipsis = true;
            this.lblSoftware.ForeColor = Color.FromArgb(56, 104, 169);
            this.lblSoftware.Location = new Point(88, 56);
            this.lblSoftware.Name = "lblSoftware";
            this.lblSoftware.Size = new Size(200, 16);
            // 
            // btnLogout
            // 
            this.btnLogout.Location = new Point(208, 88);
            this.btnLogout.Name = "btnLogout";
            this.btnLogout.Size = new Size(80, 24);
            this.btnLogout.Text = "Log out";
            this.btnLogout.Click += new System.EventHandler(this.btnLogout_Click);
            // 
            // frmProfile
            // 
            this.ClientSize = new Size(300, 124);
            this.Controls.Add(this.picPhoto);
            this.Controls.Add(this.lblName);
            this.Controls.Add(this.lblEmail);
            this.Controls.Add(this.lblSoftware);
            this.Controls.Add(this.btnLogout);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.Name = "frmProfile";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.Text = "My Mitavan";
            ((System.ComponentModel.ISupportInitialize)this.picPhoto).EndInit();
            this.ResumeLayout(false);
        }
    }
}
