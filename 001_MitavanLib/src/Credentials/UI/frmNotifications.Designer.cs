using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    partial class frmNotifications
    {
        private System.ComponentModel.IContainer components = null;
        private FlowLayoutPanel flpNotifications;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.flpNotifications = new FlowLayoutPanel();
            this.SuspendLayout();
            // 
            // flpNotifications
            // 
            this.flpNotifications.AutoScroll = true;
            this.flpNotifications.BackColor = Color.White;
            this.flpNotifications.Dock = DockStyle.Fill;
            this.flpNotifications.FlowDirection = FlowDirection.TopDown;
            this.flpNotifications.Name = "flpNotifications";
            this.flpNotifications.WrapContents = false;
            // 
            // frmNotifications
            // 
            this.ClientSize = new Size(420, 480);
            this.Controls.Add(this.flpNotifications);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.Name = "frmNotifications";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.Text = "Notifications";
            this.ResumeLayout(false);
        }
    }
}
