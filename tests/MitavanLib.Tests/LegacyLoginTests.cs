using System;
using System.Collections.Generic;
using System.Data.Entity.Core.EntityClient;
using System.Data.Entity.Core.Objects;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Mitavan.Lib.Credentials.Legacy;
using Xunit;

namespace MitavanLib.Tests
{
    // Legacy sign-in: the licence database pmaccess is unreachable here, so every path ends in a refusal.
    public class LegacyLoginTests
    {
        // Runs a job on this thread and closes each dialog it opens; returns the dialogs' captions.
        static List<string> Dismissing(Action job)
        {
            var shown = new List<string>();
            using (var timer = new System.Windows.Forms.Timer { Interval = 200 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        shown.Add(f.Text);
                        f.Close();
                    }
                };
                timer.Start();
                job();
            }
            return shown;
        }

        [Fact]
        public void TestConnectionReportsTheUnreachableLicenceServer()
        {
            bool ok = true;
            var dialogs = Dismissing(() => ok = new Login().TestConnection());

            Assert.False(ok);
            Assert.Single(dialogs);
            new clsSettings().DeleteLicenseFile();
        }

        [Fact]
        public void LastRunAheadOfTheClockDeletesTheLicence()
        {
            string path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LanleVel", "License");
            var settings = new clsSettings();
            settings.SetLastRun();
            var doc = (XmlDocument)typeof(clsSettings).GetField("doc", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(settings);
            doc.SelectSingleNode("user/last_run").InnerText = DateTime.UtcNow.AddDays(2).ToString();
            using (var fs = File.Open(path, FileMode.Open, FileAccess.ReadWrite))
                settings.Save(fs);

            var login = new Login();
            LoginCompleteEventArgs completed = null;
            login.LoginCompleted += (s, e) => completed = e;
            bool ok = true;
            Assert.Equal(new[] { "PMAccess" }, Dismissing(() => ok = login.VerifyUserNamePassword(301).Result));
            Assert.False(ok);
            Assert.Null(completed);
            Assert.False(File.Exists(path));
        }

        [Fact]
        public void LoginModelMapsWhatSignInReads()
        {
            var conn = new EntityConnection("metadata=res://*/Credentials.PMAccess.LoginModel.csdl|res://*/Credentials.PMAccess.LoginModel.ssdl|res://*/Credentials.PMAccess.LoginModel.msl;provider=System.Data.SqlClient;provider connection string='Data Source=127.0.0.1,1'");
            using (var ctx = new ObjectContext(conn))
            {
                var users = ctx.CreateObjectSet<AspNetUsers>().Where(u => u.Email == "x");
                string sql = ((ObjectQuery)users.SelectMany(u => u.AspNetCompanies).SelectMany(c => c.AspNetCompaniesSoftwares)
                    .SelectMany(cs => cs.AspNetUserSoftwares).Select(us => us.AspNetCompaniesSoftwares.AspNetSoftwares)).ToTraceString();
                Assert.Contains("[dbo].[AspNetSoftwares]", sql);
                Assert.Contains("[AspNetRoles]", ((ObjectQuery)users.SelectMany(u => u.AspNetRoles).Where(r => r.Name == "Admin")).ToTraceString());
            }
        }

        // An expired offline licence under a day-first date format: the dates the licence file keeps
        // in the current culture read back, the offline page is written, and the expiry check refuses.
        [Fact]
        public void ExpiredOfflineLicenceIsRefusedUnderDayFirstDates()
        {
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-GB");
            try
            {
                var settings = new clsSettings();
                settings.DeleteLicenseFile();
                settings = new clsSettings();
                settings.SetUser(new PMUser { Id = "-1", SS = "-1", DataSS = "", Username = "ann@example.com", FirstName = "Ann", LastName = "Lee", CompanyName = "Acme", CatalogTesting = new[] { "12" } });
                settings.AddApp(new PMApp { Id = 301, Name = "Spec", ExpireDate = new DateTime(2020, 12, 25) });

                var login = new Login();
                LoginCompleteEventArgs completed = null;
                login.LoginCompleted += (s, e) => completed = e;
                bool ok = true;
                var dialogs = Dismissing(() => ok = login.VerifyUserNamePassword(301).Result);

                Assert.False(ok);
                Assert.False(completed.isAuth);
                Assert.Equal(new[] { "License Expired" }, dialogs);
                Assert.Equal("Ann", login.FirstName);
                Assert.Contains("Offline Mode", login.Notifications);
                Assert.Equal("", new clsSettings().GetUser().SS);
            }
            finally
            {
                new clsSettings().DeleteLicenseFile();
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
