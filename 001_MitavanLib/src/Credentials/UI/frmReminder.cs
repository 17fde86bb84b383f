using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// licence-expiring reminder; OK ("Remind Me Tomorrow") snoozes it for a day
    /// </summary>
    public partial class frmReminder : Form
    {
        public frmReminder()
        {
            InitializeComponent();
        }
    }
}
