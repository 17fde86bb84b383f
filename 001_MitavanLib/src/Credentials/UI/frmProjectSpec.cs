using System;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// first run on a single-user workstation: where the library data is kept. OK saves the path
    /// here; on Cancel the caller saves the default one.
    /// </summary>
    public partial class frmProjectSpec : Form
    {
        public frmProjectSpec()
        {
            InitializeComponent();
        }

        private void frmProjectSpec_Load(object sender, EventArgs e)
        {
            txtData.Text = PMPointer.GetDataPath();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            PMPointer.SaveDataPath(txtData.Text);
        }
    }
}
