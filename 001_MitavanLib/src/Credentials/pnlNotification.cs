/*
 * A single notification row that fills its labels, round avatar and link from a post. When the
 * link is clicked, it hides the owning notifications form and passes the post's address to
 * Process.Start.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Mitavan.Lib.Credentials.UI;
using Mitavan.Lib.Images;

namespace Mitavan.Lib.Credentials
{
    public class pnlNotification : UserControl
    {
        frmNotifications frm;
        private IContainer components;
        private PictureBox picImage;
        private Label lblGroupName;
        private Label lblTitle;
        private Label lblText;
        private LinkLabel lblPostUrl;
        private Label lblTimestamp;

        public pnlNotification()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Must run before the link can be clicked, because it stores the form that the click
        /// handler hides.
        /// </summary>
        public void LoadNotification(MyMitavanBriefcasePost2 post, frmNotifications frm)
        {
            this.frm = frm;

            lblGroupName.Text = post.App;
            lblTitle.Text = post.Title;
            lblText.Text = post.Message;
            picImage.Image = ImageUtil.CreateCircularImageCutout(ImageUtil.Base64ToImage(post.UserPhoto));
            // The link target is kept in Tag, and posts without an address fall back to a fixed
            // default.
            if (string.IsNullOrEmpty(post.PostUrl))
                lblPostUrl.Tag = "https://login.portal.example";
            else
                lblPostUrl.Tag = post.PostUrl;

            // Dates use the current culture's short date pattern, and " by " plus the username
            // follow only when a username is present.
            if (string.IsNullOrEmpty(post.Username))
                lblTimestamp.Text = post.Date.ToString("d");
            else
                lblTimestamp.Text = post.Date.ToString("d") + " by " + post.Username;
        }

        private void lblPostUrl_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            frm.Hide();
            string url = lblPostUrl.Tag.ToString();
            Uri uri;
            // Only absolute http or https addresses are started; anything else is ignored,
            // although the form has already been hidden.
            if (Uri.TryCreate(url, UriKind.Absolute, out uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
                System.Diagnostics.Process.Start(url);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblGroupName = new Label();
            this.lblTitle = new Label();
            this.lblText = new Label();
            this.lblPostUrl = new LinkLabel();
            this.lblTimestamp = new Label();
            this.picImage = new PictureBox();
            ((ISupportInitialize)this.picImage).BeginInit();
            this.SuspendLayout();
            // 
            // lblGroupName
            // 
            this.lblGroupName.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.lblGroupName.AutoEllipsis = true;
            this.lblGroupName.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblGroupName.ForeColor = Color.FromArgb(56, 104, 169);
            this.lblGroupName.Location = new Point(51, 13);
            this.lblGroupName.Name = "lblGroupName";
            this.lblGroupName.Size = new Size(329, 13);
            this.lblGroupName.TabIndex = 1;
            this.lblGroupName.Text = "Software";
            // 
            // lblTitle
            // 
            this.lblTitle.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.lblTitle.AutoEllipsis = true;
            this.lblTitle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.Location = new Point(51, 32);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new Size(329, 14);
            this.lblTitle.TabIndex = 2;
            this.lblTitle.Text = "Title";
            // 
            // lblText
            // 
            this.lblText.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.lblText.AutoEllipsis = true;
            this.lblText.Location = new Point(51, 52);
            this.lblText.Name = "lblText";
            this.lblText.Size = new Size(329, 48);
            this.lblText.TabIndex = 3;
            this.lblText.Text = "Article";
            // 
            // lblPostUrl
            // 
            this.lblPostUrl.AutoSize = true;
            this.lblPostUrl.LinkBehavior = LinkBehavior.NeverUnderline;
            this.lblPostUrl.LinkColor = Color.FromArgb(56, 104, 169);
            this.lblPostUrl.Location = new Point(51, 109);
            this.lblPostUrl.Name = "lblPostUrl";
            this.lblPostUrl.Size = new Size(56, 13);
            this.lblPostUrl.TabIndex = 4;
            this.lblPostUrl.TabStop = true;
            this.lblPostUrl.Text = "Go to post";
            this.lblPostUrl.VisitedLinkColor = Color.FromArgb(56, 104, 169);
            this.lblPostUrl.LinkClicked += new LinkLabelLinkClickedEventHandler(this.lblPostUrl_LinkClicked);
            // 
            // lblTimestamp
            // 
            this.lblTimestamp.AutoSize = true;
            this.lblTimestamp.Location = new Point(51, 128);
            this.lblTimestamp.Name = "lblTimestamp";
            this.lblTimestamp.Size = new Size(30, 13);
            this.lblTimestamp.TabIndex = 5;
            this.lblTimestamp.Text = "Date";
            // 
            // picImage
            // 
            this.picImage.Location = new Point(12, 13);
            this.picImage.Name = "picImage";
            this.picImage.Size = new Size(32, 32);
            this.picImage.SizeMode = PictureBoxSizeMode.StretchImage;
            this.picImage.TabIndex = 0;
            this.picImage.TabStop = false;
            // 
            // pnlNotification
            // 
            this.Controls.Add(this.lblTimestamp);
            this.Controls.Add(this.lblPostUrl);
            this.Controls.Add(this.lblText);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.lblGroupName);
            this.Controls.Add(this.picImage);
            this.Name = "pnlNotification";
            this.Padding = new Padding(10);
            this.Size = new Size(393, 155);
            ((ISupportInitialize)this.picImage).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
