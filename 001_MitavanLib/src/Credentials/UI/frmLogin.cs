using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// user name and password prompt of the legacy sign-in; OK hands both to ProjectCloudContext
    /// </summary>
    public partial class frmLogin : Form
    {
        public frmLogin()
        {
            InitializeComponent();
        }
    }
}
