using System.Collections.Generic;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace Mitavan.Lib.Credentials.UI
{
    /// <summary>
    /// drop-down list under the notifications button: one pnlNotification per post
    /// </summary>
    public partial class frmNotifications : Form
    {
        public frmNotifications()
        {
            InitializeComponent();
        }

        public void LoadNotifications(Login mylogin)
        {
            LoadNotifications(mylogin.NotificationsList);
        }

        /// <summary>
        /// the posts as JSON, e.g. the NotificationsList the warehouse service sends
        /// </summary>
        public void LoadNotifications(string json)
        {
            LoadNotifications(JsonConvert.DeserializeObject<List<MyMitavanBriefcasePost2>>(json));
        }

        private void LoadNotifications(List<MyMitavanBriefcasePost2> posts)
        {
            while (flpNotifications.Controls.Count > 0)
                flpNotifications.Controls[0].Dispose();
            if (posts == null)
                return;
            foreach (MyMitavanBriefcasePost2 post in posts)
            {
                pnlNotification pnl = new pnlNotification();
                pnl.LoadNotification(post, this);
                flpNotifications.Controls.Add(pnl);
            }
        }
    }
}
