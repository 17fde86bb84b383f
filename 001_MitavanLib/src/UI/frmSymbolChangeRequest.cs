using System.Windows.Forms;

namespace Mitavan.Lib.UI
{
    /// <summary>
    /// Part or symbol data-problem report: enterprise, catalogue, part number, issue type, e-mail
    /// and comment. OK sends the report.
    /// </summary>
    public partial class frmSymbolChangeRequest : Form
    {
        public frmSymbolChangeRequest()
        {
            InitializeComponent();
        }
    }
}
