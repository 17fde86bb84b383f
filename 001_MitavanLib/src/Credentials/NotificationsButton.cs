/*
 * A ribbon button that opens and closes a notifications popup placed just below its own right
 * edge. On each click it finds its ribbon, its ribbon item and the host form. It then hooks the
 * form's move, resize and focus events, so the popup follows the button and hides on focus
 * changes, and shows or hides the popup. Loading notifications is passed straight through to the
 * popup form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Mitavan.Lib.Credentials.UI;
using C1.Win.Ribbon;

namespace Mitavan.Lib.Credentials
{
    public class NotificationsButton : RibbonButton
    {
        frmNotifications notifications;
        C1Ribbon rib;
        RibbonItem ri;
        Rectangle rec;
        Form frm;
        private IContainer components;

        /// <summary>
        /// In the designer the constructor stops early, so no popup form is created, Click is not
        /// wired and notifications stays null.
        /// </summary>
        public NotificationsButton()
        {
            if (isDesigntime())
                return;

            InitializeComponent();
            notifications = new frmNotifications();
        }

        public bool isDesigntime()
        {
            if (LicenseManager.UsageMode == LicenseUsageMode.Designtime)
                return true;
            return false;
        }

        private void NotificationsButton_Click(object sender, EventArgs e)
        {
            // The click does nothing when OwnerControl is null. The item and form are looked up
            // again on every click, using the Name that InitializeComponent sets.
            rib = (C1Ribbon)OwnerControl;

            if (rib == null)
                return;

            ri = (RibbonItem)rib.GetItemByName(this.Name);
            frm = (Form)rib.Parent;
            // Each click first takes off the handlers the last click added, so each is added once.
            frm.LocationChanged -= frm_LocationChanged;
            frm.SizeChanged -= frm_SizeChanged;
            frm.Activated -= frm_GotFocus;
            frm.LostFocus -= frm_GotFocus;
            frm.LocationChanged += frm_LocationChanged;
            frm.SizeChanged += frm_SizeChanged;
            frm.Activated += frm_GotFocus;
            frm.LostFocus += frm_GotFocus;

            // An open popup is hidden. A closed one is first positioned under the button and then
            // shown with the ribbon as its owner.
            if (notifications.Visible)
                notifications.Hide();
            else
            {
                frm_LocationChanged(null, null);
                notifications.Show(OwnerControl);
            }
        }

        private void frm_LocationChanged(object sender, EventArgs e)
        {
            // Right-aligns the popup with the button and puts its top at the button's bottom. For
            // a form at (100,50), an item at (400,10) sized 60×30 and a popup 300 wide, X =
            // 100+400-300+60 = 260 and Y = 50+10+30 = 90.
            rec = rib.GetItemBounds(ri);
            notifications.Location = new Point(
                frm.Location.X + rec.Location.X - notifications.Width + rec.Width,
                frm.Location.Y + rec.Location.Y + rec.Height
            );
        }
        private void frm_SizeChanged(object sender, EventArgs e)
        {
            frm_LocationChanged(null, null);
        }
        /// <summary>
        /// Wired to both Activated and LostFocus of the host form, so either event hides an open
        /// popup.
        /// </summary>
        private void frm_GotFocus(object sender, EventArgs e)
        {
            if (notifications.Visible)
                notifications.Hide();
        }
        public void LoadNotifications(Login mylogin)
        {
            notifications.LoadNotifications(mylogin);
        }
        public void LoadNotifications(string json)
        {
            notifications.LoadNotifications(json);
        }

        public void SetDarkMode(bool darkMode)
        {
            // Replaces all icons with a 32-pixel and a 16-pixel bell, recolored white in dark mode
            // and black otherwise.
            IconSet.Clear();

            Color c = darkMode ? Color.White : Color.Black;
            Bitmap img = Lib.Properties.Resources.bell;

            IconSet.Add(new C1.Framework.C1BitmapIcon(null, new Size(32, 32), Color.Transparent, Images.ImageUtil.RecolorIcon(img, c)));
            IconSet.Add(new C1.Framework.C1BitmapIcon(null, new Size(16, 16), Color.Transparent, Images.ImageUtil.RecolorIcon(img, c)));
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.Name = "NotificationsButton";
            this.Click += NotificationsButton_Click;
        }
    }
}
