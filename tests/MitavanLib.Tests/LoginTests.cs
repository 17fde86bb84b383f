using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Serialization;
using C1.Win.Ribbon;
using Mitavan.Lib.Credentials;
using Mitavan.Lib.Credentials.UI;
using MyMitavanSignIn;
using Newtonsoft.Json;
using Xunit;

namespace MitavanLib.Tests
{
    // My-Mitavan sign-in (against the refusing stand-in) and the ribbon/notification controls.
    public class LoginTests
    {
        static LoginTests()
        {
            SignInServer.Start(MCClient.ServerUrl);
        }

        [Theory]
        [InlineData("someone@example.com", "secret")]
        [InlineData("", "")]
        public async Task SignInIsRefusedByTheService(string user, string password)
        {
            var login = new Login();
            LoginCompleteEventArgs completed = null;
            login.LoginCompleted += (s, e) => completed = e;

            Assert.False(await login.VerifyUserNamePassword(301, user, password));
            Assert.Contains("mc.login: sign-in refused", login.Error);
            Assert.False(completed.isAuth);
            Assert.Equal(login.Error, completed.Message);
            Assert.False(await login.CheckSingleSession());
            Assert.True(await login.SessionSignOut());
        }

        [Fact]
        public void ProfileResponseGrantsOnlyKnownPackages()
        {
            const string xml = "<methodResponse><params><param><value><struct>" +
                "<member><name>firstname</name><value><string>Ann</string></value></member>" +
                "<member><name>app.clp.spec:custom.clp.level</name><value><string>pro</string></value></member>" +
                "<member><name>app.clp.unknown:custom.clp.level</name><value><string>pro</string></value></member>" +
                "<member><name>custom.clp.testcat.1</name><value><i4>12</i4></value></member>" +
                "</struct></value></param></params></methodResponse>";
            var response = (MethodResponse)new XmlSerializer(typeof(MethodResponse)).Deserialize(new StringReader(xml));
            var profile = new MCProfileInfo();
            profile.Update(MCClient.ToMap(response));

            Assert.Equal("Ann", profile.firstName);
            Assert.Equal(new[] { "301" }, profile.dtUserSoftware.Rows.Cast<System.Data.DataRow>().Select(r => r["SoftwareId"].ToString()));
            Assert.Equal(new List<int> { 12 }, profile.TestEnterprises);
        }

        [Fact]
        public void ClearedProfileKeepsNothingOfTheLastUser()
        {
            var profile = new MCProfileInfo();
            profile.Update(new Dictionary<string, string> { { "firstname", "Ann" }, { "uid", "7" }, { "country", "DE" }, { "company", "Acme" },
                { "custom.clp.testcat.1", "12" }, { "app.clp.spec:custom.clp.level", "pro" } });
            profile.Clear();

            Assert.Null(profile.firstName);
            Assert.Null(profile.uid);
            Assert.Null(profile.country);
            Assert.Null(profile.company);
            Assert.Null(profile.TestEnterprises);
            Assert.Empty(profile.dtUserSoftware.Rows);
        }

        [Fact]
        public void LicenceFileRoundTrips()
        {
            MCSettings.Initialize();
            MCSettings.mcFirstName = "Ann";
            MCSettings.SaveXML();
            MCSettings.mcFirstName = "changed";
            MCSettings.LoadXML();

            Assert.Equal("Ann", MCSettings.GetValue("mcFirstName"));
            Assert.True(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mitavan Library Platform", "License")));
        }

        [Fact]
        public void BriefcaseWritesItsPage()
        {
            var briefcase = new MyMitavanBriefcase();
            briefcase.Posts.Add(new MyMitavanBriefcasePost { Title = "Q&A", GroupName = "Spec", Text = "<p>new</p>" });
            string path = Path.GetTempFileName();

            Assert.True(briefcase.WriteHTML(path));
            string html = File.ReadAllText(path);
            Assert.Contains("Q&amp;A", html);
            Assert.Contains("<p>new</p>", html);
            Assert.Contains("nouser.png", html);
        }

        static (Form host, T button) OnRibbon<T>(T button) where T : RibbonItem
        {
            var host = new Form();
            var ribbon = new C1Ribbon();
            host.Controls.Add(ribbon);
            ribbon.Items.Add(button);
            host.Show();
            return (host, button);
        }

        static IEnumerable<Control> All(Control c)
        {
            return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));
        }

        [Fact]
        public void NotificationsButtonShowsOnePanelPerPost()
        {
            var posts = new List<MyMitavanBriefcasePost2>
            {
                new MyMitavanBriefcasePost2 { Id = 1, Title = "Catalog update", Message = "New parts", App = "Spec", Date = DateTime.Today, UserPhoto = Mitavan.Lib.Images.ImageUtil.BitmapToBase64(new Bitmap(8, 8)) },
                new MyMitavanBriefcasePost2 { Id = 2, Title = "Maintenance", Message = "Tonight", App = "Notify", Date = DateTime.Today, Username = "Ann", UserPhoto = Mitavan.Lib.Images.ImageUtil.BitmapToBase64(new Bitmap(8, 8)) },
            };
            var (host, button) = OnRibbon(new NotificationsButton());
            using (host)
            {
                button.LoadNotifications(JsonConvert.SerializeObject(posts).Replace("|", "-"));
                button.PerformClick();
                var frm = Application.OpenForms.OfType<frmNotifications>().Single();
                Assert.True(frm.Visible);
                Assert.Equal(2, All(frm).OfType<pnlNotification>().Count());
                Assert.Contains(All(frm), c => c.Text == posts[1].Date.ToString("d") + " by Ann");
                button.PerformClick();
                Assert.False(frm.Visible);
            }
        }

        [Fact]
        public void LoginButtonShowsProfileAndRelaysLogout()
        {
            var (host, button) = OnRibbon(new LoginButton());
            using (host)
            {
                bool loggedOut = false;
                button.OnLogout += (s, e) => loggedOut = true;
                button.LoadUserProfile("Spec", "Ann Lee", "ann@example.com", new Bitmap(16, 16));
                button.PerformClick();
                var frm = Application.OpenForms.OfType<frmProfile>().Single();

                Assert.Equal("Ann Lee", button.Text);
                Assert.True(frm.Visible);
                Assert.Contains(All(frm), c => c.Text == "ann@example.com");
                ((Button)All(frm).Single(c => c is Button)).PerformClick();
                Assert.True(loggedOut);
                Assert.False(frm.Visible);
            }
        }

        [Fact]
        public void DarkModeRecoloursTheBell()
        {
            var button = new NotificationsButton();
            Color Bell(bool dark)
            {
                button.SetDarkMode(dark);
                Assert.Equal(new[] { 32, 16 }, button.IconSet.Select(i => i.Size.Width));
                return ((Bitmap)button.IconSet[0].Image).GetPixel(16, 16);
            }
            Assert.Equal(Color.White.ToArgb() & 0xFFFFFF, Bell(true).ToArgb() & 0xFFFFFF);
            Assert.Equal(Color.Black.ToArgb() & 0xFFFFFF, Bell(false).ToArgb() & 0xFFFFFF);
        }
    }
}
