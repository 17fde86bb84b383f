using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// tells that the licence has expired; the caller rewrites the texts for "expires today"
    /// </summary>
    public partial class frmExpired : Form
    {
        public frmExpired()
        {
            InitializeComponent();
        }
    }
}
