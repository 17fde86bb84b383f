using System;
using System.Drawing;
using System.Windows.Forms;
using Mitavan.Lib.Images;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// drop-down profile card under the login button: photo, name, e-mail, software and log out
    /// </summary>
    public partial class frmProfile : Form
    {
        public event EventHandler OnLogout;

        public frmProfile()
        {
            InitializeComponent();
        }

        public void LoadProfile(Login mylogin)
        {
            lblName.Text = mylogin.FirstName + " " + mylogin.LastName;
            LoadProfile(mylogin.SoftwareDisplayName, mylogin.Email, mylogin.UserPhoto);
        }

        public void LoadProfile(string softwareName, string email, Image photo)
        {
            lblSoftware.Text = softwareName;
            lblEmail.Text = email;
            picPhoto.Image = photo == null ? null : ImageUtil.CreateCircularImageCutout(photo);
        }

        private void btnLogout_Click(object sender, EventArgs e)
        {
            Hide();
            OnLogout?.Invoke(this, EventArgs.Empty);
        }
    }
}
