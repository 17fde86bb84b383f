using Mitavan.Lib.Credentials.UI;
using Mitavan.Lib.Properties;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace Mitavan.Lib.Credentials
{
    /// <summary>
    /// Signs the user in to My Mitavan over XML-RPC (MCClient), keeps the session and profile in the
    /// licence file (MCSettings) and decides the licence of the running software.
    /// </summary>
    public class MCOverlord
    {
        private const string portal = "https://login.portal.example";
        private MCUser user;
        private MCSessionInfo session;
        private MCClient client;
        private MCExtensionInfo extension;
        private MyMitavanBriefcase briefcase = new MyMitavanBriefcase();
        private string error;

        public int SoftwareId;
        public string Notifications = "";
        public string NotificationsURL = "";
        public List<MyMitavanBriefcasePost2> NotificationsList = new List<MyMitavanBriefcasePost2>();

        public event EventHandler<LoginStatusChangedEventArgs> LoginStatusChanged;

        public MCOverlord()
        {
            MCSettings.Initialize();
            session = new MCSessionInfo();
            client = new MCClient(session);
            user = new MCUser();
            extension = new MCExtensionInfo(SoftwareId);
        }

        public MCProfileInfo profileInfo() { return user.profileInfo; }
        public string McId() { return user.mcId; }
        public MCExtensionInfo extensionInfo() { return extension; }
        public MCSessionInfo sessionInfo() { return session; }
        public MyMitavanBriefcase briefcaseInfo() { return briefcase; }
        public string GetError() { return error; }

        private void Status(string message)
        {
            LoginStatusChanged?.Invoke(this, new LoginStatusChangedEventArgs(message));
        }

        private bool Fail(string message)
        {
            error = message;
            Status(message);
            return false;
        }

        /// <summary>
        /// signs in with the given user and password, or with the stored user and session when no user name is given
        /// </summary>
        public bool initMyMitavan(int softwareId, string userName, string passWord)
        {
            error = null;
            SoftwareId = softwareId;
            extension = new MCExtensionInfo(softwareId);
            user = new MCUser(userName);
            if (string.IsNullOrEmpty(userName))
            {
                user.LoadEncipheredPassword();
                passWord = user.encipheredPassword;
            }

            Status("Signing in to My Mitavan ...");
            MethodResponse r = client.Call(new MCRequest("mc.login", "mcid", user.mcId ?? "", "password", passWord ?? "", "pkg", extension.Pkg ?? ""));
            if (r == null)
                return Fail(client.Error);
            Dictionary<string, string> map = MCClient.ToMap(r);
            session.sessionIdBuffer.Clear().Append(Value(map, "ssid"));
            session.hijackerBuffer.Clear().Append(Value(map, "hijacker"));
            session.DataSecurityStamp = Value(map, "dss");

            Status("Loading profile ...");
            r = client.Call(new MCRequest("mc.profile"));
            if (r == null)
                return Fail(client.Error);
            user.UpdateProfileInfo(MCClient.ToMap(r));
            session.dataCollected = true;
            MCSettings.mcIdLast = user.mcId;
            MCSettings.mcLoggedInOnce = true;
            MCSettings.mcWasLoggedIn = true;
            session.SaveInfo();

            if (user.profileInfo.dtUserSoftware.Select("SoftwareId='" + softwareId + "'").Length == 0)
                return Fail("You have no license for " + (extension.Name ?? softwareId.ToString()) + ".");

            Status("Loading notifications ...");
            LoadBriefcase();
            Status("Signed in");
            return true;
        }

        private static string Value(Dictionary<string, string> map, string key)
        {
            string v;
            return map.TryGetValue(key, out v) ? v : "";
        }

        /// <summary>
        /// latest activity of the user's groups: written as the notifications page and kept as NotificationsList
        /// </summary>
        private void LoadBriefcase()
        {
            MethodResponse r = client.Call(new MCRequest("mc.briefcase", "pkg", extension.Pkg ?? ""));
            Member posts = r?.Params?.FirstOrDefault()?.Value?.Struct?.Members?.FirstOrDefault(m => m.Name == "posts");
            if (posts?.Value?.ArrayValue?.Data == null)
                return;
            XmlSerializer xs = new XmlSerializer(typeof(LatestActivity));
            briefcase = new MyMitavanBriefcase() { UpdateTime = DateTime.UtcNow, SoftwareId = SoftwareId.ToString() };
            NotificationsList = new List<MyMitavanBriefcasePost2>();
            foreach (Value v in posts.Value.ArrayValue.Data.Where(d => d.Struct?.Members != null))
            {
                XElement x = new XElement("LatestActivity", v.Struct.Members.Select(m => new XElement(m.Name, m.Value?.StringValue ?? m.Value?.IntegerValue?.ToString())));
                LatestActivity a = (LatestActivity)xs.Deserialize(x.CreateReader());
                MyMitavanBriefcasePost p = new MyMitavanBriefcasePost()
                {
                    IsPost = a.IsPost == 1, GroupName = a.GroupName, Title = a.Title, Text = a.Text, FirstName = a.FirstName,
                    LastName = a.LastName, Uid = a.Uid, Timestamp = MyMitavanBriefcasePost.FromUnixTime(a.Timestamp), PostUrl = a.PostUrl
                };
                briefcase.Posts.Add(p);
                NotificationsList.Add(new MyMitavanBriefcasePost2()
                {
                    Id = a.Nid, Title = p.Title, Message = p.Text, Text = p.Text, Username = p.Name(), PostUrl = p.PostUrl,
                    UserPhoto = Images.ImageUtil.BitmapToBase64(Resources.nouser), Date = p.Timestamp, App = p.GroupName
                });
            }
            NotificationsURL = Path.Combine(PMPointer.GetTempFolder(), "Notifications_" + SoftwareId + ".html");
            if (briefcase.WriteHTML(NotificationsURL))
                Notifications = File.ReadAllText(NotificationsURL);
            briefcase.URL = NotificationsURL;
            MCSettings.BriefcaseCache = briefcase.UpdateTime;
        }

        /// <summary>
        /// true when the session was ended by a sign-in elsewhere; an unreachable service counts as no change
        /// </summary>
        public bool CheckSingleSession()
        {
            MethodResponse r = client.Call(new MCRequest("mc.checkSession"));
            if (r == null || Value(MCClient.ToMap(r), "valid") != "0")
                return false;
            session.Clear();
            session.SaveInfo();
            return true;
        }

        public async Task<bool> Logout(bool clearPassword)
        {
            await Task.Run(() => client.Call(new MCRequest("mc.logout")));
            session.Clear();
            if (clearPassword)
                MCSettings.ResetMCEncipheredPassword();
            MCSettings.mcWasLoggedIn = false;
            session.SaveInfo();
            Status("Signed out");
            return true;
        }

        public void ShowExpiring(int days)
        {
            frmReminder frm = new frmReminder();
            frm.label3.Text = days + " Days Left";
            frm.Show();
        }

        public void ShowExpiring()
        {
            new frmReminder().Show();
        }

        public void ShowExpired()
        {
            new frmExpired().Show();
        }

        public void ShowCompanyServers()
        {
            new frmCompanyServers().Show();
        }

        public void GotoMyAccount()
        {
            Process.Start(portal + "/account");
        }

        public void GotoMarketplacePage()
        {
            Process.Start(portal + "/marketplace");
        }

        public void GotoMyDashboard()
        {
            Process.Start(portal + "/dashboard");
        }
    }
}
