/*
 * Ribbon button that toggles a profile popup anchored beneath it, forwards the popup's logout as
 * its own OnLogout, and fills both from login data. A click hooks the host form's move, resize,
 * activate and focus-loss events, so the popup follows the button and closes when the form is
 * activated or loses focus.
 */
using Mitavan.Lib.Credentials.UI;
using C1.Win.Ribbon;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials
{
    public class LoginButton : RibbonButton
    {
        frmProfile profile;
        C1Ribbon rib;
        RibbonItem ri;
        Rectangle rec;
        Form frm;
        private IContainer components;

        public event EventHandler OnLogout;
        public LoginButton()
        {
            InitializeComponent();
            profile = new Mitavan.Lib.Credentials.UI.frmProfile();
            profile.OnLogout += new System.EventHandler(profile_OnLogout);
        }

        private void profile_OnLogout(object sender, EventArgs e)
        {
            OnLogout?.Invoke(this, new EventArgs());
        }

        private void LoginButton_Click(object sender, EventArgs e)
        {
            // The owning ribbon and its parent form are looked up on each click, not in the
            // constructor; a button without an owner does nothing.
            rib = (C1.Win.Ribbon.C1Ribbon)OwnerControl;
            if (rib == null)
                return;
            ri = (RibbonItem)rib.GetItemByName(Name);
            frm = (Form)rib.Parent;
            // Each click first takes off the handlers the last click added, so each is added once.
            frm.LocationChanged -= Frm_LocationChanged;
            frm.SizeChanged -= Frm_SizeChanged;
            frm.Activated -= Frm_GotFocus;
            frm.LostFocus -= Frm_GotFocus;
            frm.LocationChanged += Frm_LocationChanged;
            frm.SizeChanged += Frm_SizeChanged;
            frm.Activated += Frm_GotFocus;
            frm.LostFocus += Frm_GotFocus;
            if (profile.Visible)
                profile.Hide();
            else
            {
                // Positions the popup before showing it, using the same calculation as a form
                // move.
                Frm_LocationChanged(null, null);
                profile.Show(OwnerControl);
            }
        }

        private void Frm_LocationChanged(object sender, EventArgs e)
        {
            rec = rib.GetItemBounds(ri);
            // Puts the popup's right edge at the button's right edge and its top at the button's
            // bottom. For example, a form at (100, 50), a button at (600, 20) sized 80 by 30 and a
            // popup 300 wide give (480, 100).
            profile.Location = new Point(frm.Location.X + rec.Location.X - profile.Width + rec.Width, frm.Location.Y + rec.Location.Y + rec.Height);
        }

        private void Frm_SizeChanged(object sender, EventArgs e)
        {
            Frm_LocationChanged(null, null);
        }

        /// <summary>
        /// Hooked to both Activated and LostFocus, so either event hides an open popup.
        /// </summary>
        private void Frm_GotFocus(object sender, EventArgs e)
        {
            if (profile.Visible)
                profile.Hide();
        }

        public void LoadUserProfile(Login mylogin)
        {
            Text = mylogin.FirstName + " " + mylogin.LastName;
            profile.LoadProfile(mylogin);
        }

        public void LoadUserProfile(string softwarename, string username, string email, Image photo)
        {
            Text = username;
            profile.LoadProfile(softwarename, email, photo);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            Name = "LoginButton";
            Text = "Login ...";
            Click += new System.EventHandler(LoginButton_Click);
        }
    }
}
