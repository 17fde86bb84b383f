using System;
using System.Data;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// picks one of the company's data servers; txtData shows the data path of the chosen one
    /// </summary>
    public partial class frmCompanyServers : Form
    {
        public frmCompanyServers()
        {
            InitializeComponent();
        }

        private void cboServers_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cboServers.SelectedItem is DataRowView row)
                txtData.Text = row["DataPath"].ToString();
        }
    }
}
