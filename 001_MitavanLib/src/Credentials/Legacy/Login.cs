/*
 * Signs a user in to a licensed program, either online against the cloud database through
 * ProjectCloudContext or offline from the license data cached by clsSettings, and exposes the
 * resulting profile, license tables and notifications as public fields. VerifyUserNamePassword
 * drives the flow: it sets role flags from the process name, checks the clock, lets OfflineCheck
 * and CheckInternet pick online or offline, and online it loads user, company, licenses,
 * notifications, servers and test catalogs, records a login row and caches a fresh user before
 * Authorize checks expiry. The cached user in settings is shared state: ClearPW blanks its id and
 * stamps on failures, CheckSingleSession compares its stamp with the server, and SessionSignOut
 * rotates the server stamp and marks the row SetLastLogin recorded. Message logs each status line
 * to a file and either shows a message box or raises LoginErrored, depending on Globals.isServer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity.Validation;
using System.Security.Cryptography;
using System.Text;
using Mitavan.Lib.Credentials.UI;
using Mitavan.Lib.Extensions;
using Mitavan.Lib.Images;
using Mitavan.Lib.UI;
using SpecificationDatabase;
using System.Linq;
using Mitavan.Lib.Properties;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Reflection;
using System.IO;
using System.Net.NetworkInformation;
using System.Drawing;
using System.Globalization;
using System.IO.Compression;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// Holds one sign-in session; the public fields are only meaningful after
    /// VerifyUserNamePassword has run, and most other members read state it leaves behind
    /// (settings, user, user_settings, SoftwareId, lastLoginId).
    /// </summary>
    public class Login
    {
        /// <summary>
        /// Server-side user entity loaded by the online sign-in; CheckSingleSession and
        /// SessionSignOut reuse its Id and reload it.
        /// </summary>
        private AspNetUsers user;
        /// <summary>
        /// License entry for SoftwareId read from the local cache; OfflineCheck refuses offline use
        /// when it is null, and the offline branch takes the expiry date from it.
        /// </summary>
        private PMApp _app;
        /// <summary>
        /// Local cache of the user, apps and timestamps; created at the start of each sign-in and
        /// set to null by both sign-out methods, so later calls that use it need a new sign-in
        /// first.
        /// </summary>
        private clsSettings settings;
        /// <summary>
        /// Cached user as read at sign-in, replaced after a successful online sign-in; OfflineCheck
        /// reads its Id and SS sentinels.
        /// </summary>
        private PMUser user_settings;
        /// <summary>
        /// HtmlFileStream waits this many milliseconds between attempts to open the notifications
        /// file.
        /// </summary>
        private static readonly int FILE_ACCESS_INTERVAL = 100;
        /// <summary>
        /// HtmlFileStream tries at most this many times; with FILE_ACCESS_INTERVAL that is up to 49
        /// sleeps, about 4.9 seconds of waiting.
        /// </summary>
        private static readonly int FILE_ACCESS_NUM_TRIES = 50;
        /// <summary>
        /// HRESULT compared in HtmlFileStream to tell a sharing violation, which is retried, from
        /// other IO errors, which are thrown.
        /// </summary>
        private static readonly int SHARING_VIOLATION_HRESULT = -2147024864;
        /// <summary>
        /// Set by CheckInternet; when true, CheckSingleSession and SessionSignOut skip the server.
        /// </summary>
        private bool isOffline;
        /// <summary>
        /// Set by OfflineCheck when the cached user has Id and SS both equal to "-1"; it forces the
        /// offline path and skips the grace-period check.
        /// </summary>
        private bool isOfflineLicense;
        /// <summary>
        /// Id of the login row written or updated by SetLastLogin, later marked signed out by
        /// SessionSignOut.
        /// </summary>
        private int lastLoginId;
        /// <summary>
        /// Result of the current sign-in; Message also passes it into LoginErrored arguments.
        /// </summary>
        private bool isAuth;

        //Login Success
        public string UserId;
        public string Email;
        public string FirstName;
        public string LastName;
        public string CompanyName;
        public int CompanyId;
        public DataTable dtUserSoftware;
        public DataTable dtSoftwareFiles;
        public DataTable dtCompanySoftware;
        public DataTable dtCatalogTesting;
        public DataTable dtCompanySettings;
        public bool isCompanyAdmin;
        public bool isPMAdmin;
        public bool isSupport;
        public string Notifications;
        public string NotificationsURL;
        public List<MyMitavanBriefcasePost2> NotificationsList;
        public string ActiveCatalogs;
        public string ServerAddress;
        public int ServerPort;
        public string DataPath;
        public string PrintTemplates;
        public string AppSettings;
        public int SoftwareId;
        public string SoftwareName;
        private string SoftwareDisplayName;
        public Image UserPhoto;
        public bool isProjectSpecLicensed;
        public string DataSecurityStamp;
        /// <summary>
        /// Security stamp as cached locally at the start of sign-in; the offline branch checks its
        /// license expiry only when this is non-empty.
        /// </summary>
        public string ss;
        public DateTime LastSignIn;
        public string Error;

        /// <summary>
        /// Raised once at the end of VerifyUserNamePassword when no early return or exception
        /// occurred, carrying isAuth even when it is false.
        /// </summary>
        public event EventHandler<LoginCompleteEventArgs> LoginCompleted;
        /// <summary>
        /// Raised by TriggerErrorEvent, which Message calls in server mode for every message
        /// flagged to be shown.
        /// </summary>
        public event EventHandler<LoginCompleteEventArgs> LoginErrored;
        /// <summary>
        /// Raised during online sign-in after the test catalogs are loaded and the data path has
        /// been chosen.
        /// </summary>
        public event EventHandler CatalogsActiveCompleted;

        /// <summary>
        /// Signs in with empty credentials, which ProjectCloudContext receives unchanged along with
        /// isMyMitavan false.
        /// </summary>
        public async Task<bool> VerifyUserNamePassword(int softwareId)
        {
            return await VerifyUserNamePassword(softwareId, "", "");
        }

        /// <summary>
        /// Chains to the four-argument overload with isMyMitavan false.
        /// </summary>
        public async Task<bool> VerifyUserNamePassword(int softwareId, string userName = "", string passWord = "")
        {
            return await VerifyUserNamePassword(softwareId, userName, passWord, false);

        }

        /// <summary>
        /// Returns true when the user is signed in and the license for softwareId is valid;
        /// SoftwareId 0 skips the per-software checks, login row and expiry check and succeeds once
        /// the user and company load.
        /// </summary>
        public async Task<bool> VerifyUserNamePassword(int softwareId, string userName = "", string passWord = "", bool isMyMitavan = false)
        {
            // Reset first so an early return or exception reports false unless a branch has
            // already set it.
            isAuth = false;
            try
            {
                SoftwareId = softwareId;
                // The program's own name: a host such as mono-service gives the process its name.
                SoftwareName = Assembly.GetEntryAssembly()?.GetName().Name ?? Process.GetCurrentProcess().ProcessName;

                // The program's name sets the role flags. isServer and isSetup later suppress
                // dialogs, session enforcement and the data-path setup, and isSetup also skips
                // notifications.
                if (SoftwareId == (int)LicenseGUID.DataWarehouse)
                {
                    if (SoftwareName == "DataWarehouse")
                    {
                        Globals.isServer = true;
                        Globals.isSetup = false;
                    }
                    else if (SoftwareName == "SetupSettings")
                    {
                        Globals.isServer = false;
                        Globals.isSetup = true;
                    }
                    else if (SoftwareName == "DataWarehouseTray")
                    {
                        Globals.isServer = false;
                        Globals.isSetup = true;
                    }
                    else
                    {
                        Globals.isServer = false;
                        Globals.isSetup = false;
                    }
                }
                else
                {
                    Globals.isServer = false;
                    Globals.isSetup = false;
                }
                settings = new clsSettings(false);
                // Guards against a clock set backwards: TimeSpan.Days truncates toward zero, so a
                // last run 36 hours in the future gives -1 and is rejected, while 12 hours in the
                // future gives 0 and passes.
                DateTime lastRun = DateTime.Parse(settings.GetLastRun());
                if ((DateTime.UtcNow - lastRun).Days < 0)
                {
                    Message("Last run time is invalid. Try to sign in again.", true);
                    if (settings != null) settings.DeleteLicenseFile();
                    return isAuth;
                }
                // Updated only after the check passes, so a rejected clock leaves the stored value
                // in place.
                settings.SetLastRun();
                user_settings = settings.GetUser();
                ss = user_settings.SS;
                DataSecurityStamp = user_settings.DataSS;
                UserId = user_settings.Id;
                _app = settings.GetApp(SoftwareId);
                // OfflineCheck also runs CheckInternet, which sets isOffline; an offline license
                // bypasses its failure result.
                if (!OfflineCheck() && !isOfflineLicense)
                {
                    return isAuth;
                }
                // Offline: the profile comes entirely from the cache, admin roles and the photo
                // are dropped, and success depends only on the cached expiry date.
                if (isOfflineLicense || isOffline)
                {
                    Message("Offline Mode", false);
                    UserId = user_settings.Id;
                    Email = user_settings.Username;
                    FirstName = user_settings.FirstName;
                    LastName = user_settings.LastName;
                    isPMAdmin = false;
                    isCompanyAdmin = false;
                    isSupport = false;
                    UserPhoto = null;
                    CompanyId = user_settings.CompanyId;
                    CompanyName = user_settings.CompanyName;
                    DataSecurityStamp = user_settings.DataSS;
                    Notifications = GetOfflineNotifications();
                    dtCatalogTesting = new DataTable();
                    dtCatalogTesting.Columns.Add("Id");
                    dtCatalogTesting.Columns.Add("EnterpriseId");
                    // Cached test catalogs are stored as plain ids, so the table gets sequential
                    // row ids; ["A", "B"] becomes rows (1, "A") and (2, "B").
                    int i = 0;
                    if (user_settings.CatalogTesting != null)
                    {
                        foreach (var x in user_settings.CatalogTesting)
                        {
                            i++;
                            dtCatalogTesting.Rows.Add(i, x);
                        }
                    }
                    // With no cached stamp or no cached app entry, isAuth stays false, yet
                    // LoginCompleted is still raised at the end.
                    if (ss != "" && _app != null)
                    {
                        DateTime expire = _app.ExpireDate;
                        DateTime serverDate = DateTime.UtcNow;
                        isAuth = CompareDates(expire, serverDate);
                    }
                }
                else
                {
                    Console.WriteLine("VerifyUserNamePassword for Legacy");
                    using (var db = new ProjectCloudContext(SoftwareId, userName, passWord, isMyMitavan))
                    {
                        // The context reports its own error text and a CloseMe flag; when CloseMe
                        // is set, sign-in stops without a message and the cached stamps are
                        // cleared.
                        Error = db.Error;
                        if (db.CloseMe)
                        {
                            ClearPW();
                            return false;
                        }
                        user = db.User;
                        if (user == null)
                        {
                            Message("Error during log in.", false);
                            ClearPW();
                            return false;
                        }
                        // UserId must be set before GetCompaniesSoftwares, which filters this
                        // user's license assignments by it.
                        UserId = user.Id;
                        Email = user.Email;
                        FirstName = user.FirstName;
                        LastName = user.LastName;
                        isPMAdmin = isRole("Admin");
                        isCompanyAdmin = isRole("Manager");
                        isSupport = isRole("Support");
                        UserPhoto = ByteToImage(user.UserPhoto);
                        DataSecurityStamp = user.DataSecurityStamp;
                        // Only the first company linked to the user is used.
                        AspNetCompanies company = user.AspNetCompanies.FirstOrDefault();
                        if (company != null)
                        {
                            CompanyName = company.Name;
                            CompanyId = company.Id;
                        }
                        else
                        {
                            Message("Your account is not associated to a company. Please contact support.", true);
                            ClearPW();
                            return false;
                        }
                        if (user.LockoutEnabled)
                        {
                            Message("You've been locked out of your account.", true);
                            ClearPW();
                            return false;
                        }
                        // Also fills dtCompanySoftware, dtUserSoftware and dtSoftwareFiles, which
                        // the next check and Authorize query.
                        AspNetCompaniesSoftwares companySoftware = GetCompaniesSoftwares(company);
                        if (companySoftware == null && SoftwareId != 0)
                        {
                            Message("This software is unauthorized for this company.", true);
                            ClearPW();
                            return false;
                        }
                        // DataTable.Select filter text: for SoftwareId 12 this is "SoftwareId=12",
                        // matching rows assigned to this user for that program.
                        var rows = dtUserSoftware.Select("SoftwareId=" + SoftwareId.ToString());
                        if (rows.Count() == 0 && SoftwareId != 0)
                        {
                            Message("This software is unauthorized for this user.", true);
                            ClearPW();
                            return false;
                        }

                        // Only interactive client apps take part in single-session enforcement;
                        // server, setup and SoftwareId 0 leave the stamp and sign-out state
                        // untouched.
                        if (SoftwareId != 0 && !Globals.isServer && !Globals.isSetup)
                        {
                            // A new stamp makes CheckSingleSession in other running copies see a
                            // mismatch; it must be assigned before user_settings is built below so
                            // this process caches the new value.
                            if (!user.SignedOut && user.SecurityStamp != db.ss)
                            {
                                //log out other apps
                                user.SecurityStamp = Guid.NewGuid().ToString("D");
                            }
                            else
                            {
                                user.SignedOut = false;
                                user.SignedOutDate = null;
                            }
                        }
                        if (!Globals.isSetup)
                        {
                            GetNotifications(db, company);
                        }

                        // Fills dtCompanySettings, which SetPMPointer reads, so the order of these
                        // calls matters.
                        if (SoftwareId != 0)
                            GetCompanyServers(company);

                        GetTestCatalogs();

                        if (SoftwareId != 0 && !Globals.isServer && !Globals.isSetup)
                        {
                            SetPMPointer();
                        }
                        CatalogsActiveCompleted?.Invoke(this, EventArgs.Empty);

                        // companySoftware is non-null here because the earlier check returned when
                        // it was null and SoftwareId was non-zero.
                        if (SoftwareId != 0)
                        {
                            SetLastLogin(db, companySoftware.Id);
                            LastSignIn = DateTime.UtcNow;
                        }

                        // Rebuilt from the server user so the cached SS and DataSS match what is
                        // saved below; offline sign-in and CheckSingleSession read these values
                        // later.
                        user_settings = new PMUser()
                        {
                            Id = user.Id
                                ,
                            SS = user.SecurityStamp
                                ,
                            DataSS = user.DataSecurityStamp
                                ,
                            Username = user.UserName
                                ,
                            FirstName = user.FirstName
                                ,
                            LastName = user.LastName
                                ,
                            CompanyId = CompanyId
                                ,
                            CompanyName = CompanyName
                        };
                        // Cached as EnterpriseId strings only; the offline branch rebuilds the
                        // table from this array.
                        System.Collections.ArrayList tests = new System.Collections.ArrayList();
                        foreach (DataRow dr in dtCatalogTesting.Rows)
                        {
                            tests.Add(dr["EnterpriseId"].ToString());
                        }
                        user_settings.CatalogTesting = tests.ToArray(typeof(string)) as string[];

                        settings.SetUser(user_settings);

                        // Authorize also writes each licensed app with its expiry into the cache,
                        // which offline sign-in reads through GetApp.
                        if (SoftwareId != 0)
                        {
                            isAuth = Authorize(db);
                        }
                        else
                        {
                            isAuth = true;
                        }
                        // Persists the stamp and sign-out changes made to the tracked user entity
                        // above.
                        db.SaveChanges();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure deletes the local license file and returns without raising
                // LoginCompleted.
                Message("Error during login. Please restart application. - " + ex.ToString(), true);
                if (settings != null) settings.DeleteLicenseFile();
                return isAuth;
            }
            TriggerCompleteEvent(isAuth, "Login Completed");
            // Wrapping an already-known bool; the method does its work synchronously apart from
            // this return.
            return await Task.FromResult(isAuth);
        }

        /// <summary>
        /// Routes a context error either to LoginErrored on a server or to a message box elsewhere.
        /// </summary>
        private void _LoginErrored(object sender, ProjectCloudContext.LoginErrorEventArgs e)
        {
            if (Globals.isServer)
                TriggerErrorEvent(e.isAuth, e.Message);
            else
                Message(e.Message, true);
        }

        private void TriggerCompleteEvent(bool isAuth, string msg)
        {
            LoginCompleteEventArgs args = new LoginCompleteEventArgs();
            args.isAuth = isAuth;
            args.Message = msg;
            LoginCompleted?.Invoke(this, args);
        }

        private void TriggerErrorEvent(bool isAuth, string msg)
        {
            LoginCompleteEventArgs args = new LoginCompleteEventArgs();
            args.isAuth = isAuth;
            args.Message = msg;
            Console.WriteLine("Error: " + msg);
            LoginErrored?.Invoke(this, args);
        }

        /// <summary>
        /// Opening and disposing a context is enough to test it; any exception is shown and
        /// reported as false.
        /// </summary>
        public bool TestConnection()
        {
            try
            {
                using (var db = new ProjectCloudContext(SoftwareId, "", "", false))
                {
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true when another sign-in has replaced this session: the server stamp differs
        /// from the cached one, and the cached credentials are then cleared. Offline modes and
        /// server errors return false.
        /// </summary>
        public Task<bool> CheckSingleSession()
        {
            string dbSS;
            try
            {
                if (isOffline) return Task.FromResult(false);
                if (isOfflineLicense) return Task.FromResult(false);
                using (var db = new ProjectCloudContext(SoftwareId, "", "", false))
                {
                    // Needs user from an earlier online sign-in, since its Id selects the row to
                    // reload.
                    user = db.AspNetUsers.Where(u => u.Id == user.Id).FirstOrDefault();
                }
                dbSS = user.SecurityStamp;
                if (settings.GetUser().SS != dbSS)
                {
                    ClearPW();
                    return Task.FromResult(true);
                }
            }
            catch (Exception ex)
            {
                Message("Unable to reach server during single session check. Error: " + ex.ToString(), false);
            }
            return Task.FromResult(false);
        }

        /// <summary>
        /// Adds a company data-server entry with only a data path and name; address and templates
        /// are empty and the port is 0. Failures are shown and return false.
        /// </summary>
        public bool AddDataServer(int company_id, string data_path, string name)
        {
            try
            {
                using (var db = new ProjectCloudContext(SoftwareId, "", "", false))
                {
                    // This local shadows the settings field inside the using block.
                    AspNetCompanySettings settings = new AspNetCompanySettings()
                    {
                        CompanyId = company_id,
                        ServerAddress = "",
                        ServerPort = 0,
                        DataPath = data_path,
                        PrintTemplates = "",
                        Name = name
                    };
                    db.AspNetCompanySettings.Add(settings);
                    db.SaveChanges();
                }
            }
            catch (Exception e)
            {
                Message(e.ToString(), true);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Asks for the data path only while PMPointer.GetMultiUser reports -1; the choice is saved
        /// as 1 when the company has servers and 0 otherwise.
        /// </summary>
        private void SetPMPointer()
        {
            try
            {
                if (PMPointer.GetMultiUser() == -1)
                {
                    if (dtCompanySettings.Rows.Count != 0)
                    {
                        frmCompanyServers servers = new frmCompanyServers();
                        servers.cboServers.DataSource = dtCompanySettings;
                        servers.cboServers.DisplayMember = "Name";
                        servers.cboServers.ValueMember = "Id";
                        Globals.SetWindowPos(servers.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
                        // Any result other than OK falls back to the default data path.
                        if (servers.ShowDialog() == DialogResult.OK)
                            PMPointer.SaveDataPath(servers.txtData.Text);
                        else
                            PMPointer.SaveDataPath(PMPointer.GetDefaultDataPath);
                        PMPointer.SaveMultiUser(1);
                    }
                    else
                    {
                        frmProjectSpec ps = new frmProjectSpec();
                        Globals.SetWindowPos(ps.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
                        // Only Cancel resets to the default path; other results keep whatever the
                        // form saved.
                        if (ps.ShowDialog() == DialogResult.Cancel)
                            PMPointer.SaveDataPath(PMPointer.GetDefaultDataPath);
                        PMPointer.SaveMultiUser(0);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        /// <summary>
        /// Records this machine's sign-in for the company license and sets lastLoginId; the
        /// timestamp comes from the database's getdate(), not the local clock.
        /// </summary>
        private void SetLastLogin(ProjectCloudContext db, int CompanySoftwareId)
        {
            string mac = GetMacAddress();
            string systemName = System.Environment.MachineName;
            string os = GetOSName() + " " + GetOSArchitecture();
            string pmsversion = GetSoftwareVersion();
            string pmaversion = GetPMAccessVersion();
            // Newest earlier row for the same license, machine name and user.
            AspNetLogins lastrun = user.AspNetLogins.Where(u => u.CompanySoftwareId == CompanySoftwareId
                && u.SystemName == systemName
                && u.UserId == UserId
            ).OrderByDescending(u => u.LastRun).FirstOrDefault();

            if (DataPath == null || DataPath == "")
                DataPath = PMPointer.GetDataPath();

            if (lastrun == null)
            {
                string sql = "INSERT INTO [dbo].[AspNetLogins] ([UserId],[CompanySoftwareId],[LastRun],[MAC],[SystemName],[OS],[SignedOut],[SignedOutDate],[SoftwareVersion],[PMAccessVersion],[DataPath])" +
                                " OUTPUT INSERTED.Id VALUES (@P0, @P1, getdate(), @P2, @P3, @P4, 0, NULL, @P5, @P6, @P7)";
                // Parameters are positional: UserId is @P0, CompanySoftwareId @P1, mac @P2 through
                // DataPath @P7; OUTPUT INSERTED.Id returns the new row's id.
                var parameters = new List<object> { UserId, CompanySoftwareId, mac, systemName, os, pmsversion, pmaversion, DataPath }
                .ToArray();
                int id = db.Database.SqlQuery<int>(sql, parameters).Single();
                lastLoginId = id;
            }
            else
            {
                if (lastrun.SystemName != systemName)
                {
                    string sql = "INSERT INTO [dbo].[AspNetLogins] ([UserId],[CompanySoftwareId],[LastRun],[MAC],[SystemName],[OS],[SignedOut],[SignedOutDate],[SoftwareVersion],[PMAccessVersion],[DataPath])" +
                                    " OUTPUT INSERTED.Id VALUES (@P0, @P1, getdate(), @P2, @P3, @P4, 0, NULL, @P5, @P6, @P7)";
                    var parameters = new List<object> { UserId, CompanySoftwareId, mac, systemName, os, pmsversion, pmaversion, DataPath }
                    .ToArray();
                    int id = db.Database.SqlQuery<int>(sql, parameters).Single();
                    lastLoginId = id;
                }
                else
                {
                    // Reuses the existing row, resetting it to signed in and refreshing machine
                    // details.
                    string sql = "UPDATE [dbo].[AspNetLogins] SET [LastRun]=getdate(),[MAC]=@P0,[SystemName]=@P1,[OS]=@P2,[SignedOut]=0,[SignedOutDate]=NULL,[SoftwareVersion]=@P3,[PMAccessVersion]=@P4,[DataPath]=@P5 WHERE [Id]=@P6";
                    // Here the order differs: mac is @P0 and the row id is @P6.
                    var parameters = new List<object> { mac, systemName, os, pmsversion, pmaversion, DataPath, lastrun.Id }
                    .ToArray();
                    db.Database.ExecuteSqlCommand(sql, parameters);
                    lastLoginId = lastrun.Id;
                }
            }
        }

        /// <summary>
        /// Rebuilds the test-catalog table from the user's server records; the EnterpriseId column
        /// is what gets cached.
        /// </summary>
        private void GetTestCatalogs()
        {
            dtCatalogTesting = new DataTable();
            dtCatalogTesting.Columns.Add("Id");
            dtCatalogTesting.Columns.Add("EnterpriseId");
            foreach (AspNetUserTests test in user.AspNetUserTests)
            {
                dtCatalogTesting.Rows.Add(test.Id, test.EnterpriseId);
            }
        }

        /// <summary>
        /// Fills dtCompanySettings with every data server the company has; the column order matches
        /// the Rows.Add values.
        /// </summary>
        private void GetCompanyServers(AspNetCompanies company)
        {
            dtCompanySettings = new DataTable();
            dtCompanySettings.Columns.Add("Id");
            dtCompanySettings.Columns.Add("CompanyId");
            dtCompanySettings.Columns.Add("ServerAddress");
            dtCompanySettings.Columns.Add("ServerPort");
            dtCompanySettings.Columns.Add("DataPath");
            dtCompanySettings.Columns.Add("PrintTemplates");
            dtCompanySettings.Columns.Add("Name");
            foreach (AspNetCompanySettings setting in company.AspNetCompanySettings)
            {
                dtCompanySettings.Rows.Add(setting.Id, setting.CompanyId,
                    setting.ServerAddress, setting.ServerPort, setting.DataPath, setting.PrintTemplates, setting.Name);
            }

            if (!Globals.isServer && !Globals.isSetup)
            {
                // Only interactive clients in multi-user mode 1 are offered setup when the company
                // has no servers; Yes opens the web portal in the default browser.
                if (dtCompanySettings.Rows.Count == 0 && PMPointer.GetMultiUser() == 1)
                {
                    if (MessageBox.Show("Your company doesn't have CI Library Warehouse setup. Do you want to set up CI Library Warehouse now?",
                        "Mitavan Library Platform", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        Process.Start("https://login.portal.example");
                    }
                }
            }
        }

        /// <summary>
        /// Builds the company and user license tables, collects active installable files for each
        /// of the user's licenses and sets isProjectSpecLicensed, then returns the company license
        /// for SoftwareId or null when the company has none.
        /// </summary>
        private AspNetCompaniesSoftwares GetCompaniesSoftwares(AspNetCompanies company)
        {
            List<AspNetCompaniesSoftwares> s = company.AspNetCompaniesSoftwares.ToList();
            isProjectSpecLicensed = false;
            dtCompanySoftware = new DataTable();
            dtCompanySoftware.Columns.Add("Id");
            dtCompanySoftware.Columns.Add("Name");
            dtCompanySoftware.Columns.Add("Expiration", typeof(DateTime));
            dtCompanySoftware.Columns.Add("Licenses");

            dtUserSoftware = new DataTable();
            dtUserSoftware.Columns.Add("Id");
            dtUserSoftware.Columns.Add("Name");
            dtUserSoftware.Columns.Add("Expiration", typeof(DateTime));
            dtUserSoftware.Columns.Add("SoftwareId");

            dtSoftwareFiles = new DataTable();
            dtSoftwareFiles.Columns.Add("SoftwareId");
            dtSoftwareFiles.Columns.Add("Name");
            dtSoftwareFiles.Columns.Add("URL");
            dtSoftwareFiles.Columns.Add("isPrereq");
            dtSoftwareFiles.Columns.Add("Sort");
            dtSoftwareFiles.Columns.Add("SilentArg");
            dtSoftwareFiles.Columns.Add("isDataRelated");

            foreach (AspNetCompaniesSoftwares cs in s)
            {
                dtCompanySoftware.Rows.Add(cs.Id, cs.AspNetSoftwares.Alias, cs.Expires, cs.Licenses);
                // A company license can be assigned to several users; only this user's rows go
                // into dtUserSoftware and dtSoftwareFiles.
                var uCS = cs.AspNetUserSoftwares.Where(u => u.UserId == UserId);
                foreach (AspNetUserSoftwares us in uCS)
                {
                    dtUserSoftware.Rows.Add(us.Id, us.AspNetCompaniesSoftwares.AspNetSoftwares.Alias,
                        us.AspNetCompaniesSoftwares.Expires, us.AspNetCompaniesSoftwares.SoftwareId);
                    var aspNetSoftwaresFiles = us.AspNetCompaniesSoftwares.AspNetSoftwares.AspNetSoftwaresFiles.Where(x => x.isActive && x.isFile);
                    foreach (AspNetSoftwaresFiles file in aspNetSoftwaresFiles)
                    {
                        dtSoftwareFiles.Rows.Add(us.AspNetCompaniesSoftwares.SoftwareId, us.AspNetCompaniesSoftwares.AspNetSoftwares.Alias, file.FilePath, file.isPrereq, file.Sort, file.SilentArg, file.isDataRelated);
                    }

                    if (us.AspNetCompaniesSoftwares.SoftwareId == (int)LicenseGUID.ProjectSpecification)
                        isProjectSpecLicensed = true;
                }
            }

            return s.Where(t => t.SoftwareId == SoftwareId).FirstOrDefault();
        }

        /// <summary>
        /// Collects up to five newest entries each of global, company and per-software
        /// notifications, at most fifteen, in that order and tagged Everyone, Company and Software;
        /// an error leaves the list partly filled and is only shown.
        /// </summary>
        private void GetNotifications(ProjectCloudContext db, AspNetCompanies company)
        {
            Console.WriteLine("GetNotifications for Legacy");
            try
            {
                NotificationsList = new List<MyMitavanBriefcasePost2>();

                List<AspNetNotifications> s = db.AspNetNotifications.OrderByDescending(x => x.Date).Take(5).ToList();
                List<AspNetCompaniesNotifications> s1 = company.AspNetCompaniesNotifications.OrderByDescending(x => x.Date).Take(5).ToList();
                List<AspNetSoftwaresNotifications> s2 = db.AspNetSoftwaresNotifications.Where(x => x.SoftwareId == SoftwareId).OrderByDescending(x => x.Date).Take(5).ToList();
                Console.WriteLine("AllNotifications Count: " + s.Count.ToString());
                Console.WriteLine("CompanyNotifications Count: " + s1.Count.ToString());
                Console.WriteLine("SoftwareNotifications Count: " + s2.Count.ToString());
                foreach (AspNetNotifications n in s)
                {
                    MyMitavanBriefcasePost2 m = new MyMitavanBriefcasePost2();
                    m.Id = n.Id;
                    m.Title = n.Title;
                    m.Message = n.Message;
                    m.Text = n.Message;
                    m.Username = "";
                    m.CompanyName = company.Name;
                    m.UserPhoto = ImageUtil.BitmapToBase64(Resources.nouser);
                    m.Date = n.Date;
                    m.App = "Everyone";
                    m.PostUrl = "https://login.portal.example";
                    m.Email = "0";
                    NotificationsList.Add(m);
                }
                foreach (AspNetCompaniesNotifications n in s1)
                {
                    MyMitavanBriefcasePost2 m = new MyMitavanBriefcasePost2();
                    m.Id = n.Id;
                    m.Title = n.Title;
                    m.Message = n.Message;
                    m.Text = n.Message;
                    m.Username = "";
                    m.CompanyName = company.Name;
                    m.UserPhoto = ImageUtil.BitmapToBase64(Resources.nouser);
                    m.Date = n.Date;
                    m.App = "Company";
                    m.PostUrl = "https://login.portal.example";
                    m.Email = "0";
                    NotificationsList.Add(m);
                }
                foreach (AspNetSoftwaresNotifications n in s2)
                {
                    MyMitavanBriefcasePost2 m = new MyMitavanBriefcasePost2();
                    m.Id = n.Id;
                    m.Title = n.Title;
                    m.Message = n.Message;
                    m.Text = n.Message;
                    m.Username = "";
                    m.CompanyName = company.Name;
                    m.UserPhoto = ImageUtil.BitmapToBase64(Resources.nouser);
                    m.Date = n.Date;
                    m.App = "Software";
                    m.PostUrl = "https://login.portal.example";
                    m.Email = "0";
                    NotificationsList.Add(m);
                }
                Console.WriteLine("Notifications Count: " + NotificationsList.Count.ToString());

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());

            }
        }

        /// <summary>
        /// Writes a single fixed offline card to the notifications HTML file and returns its text;
        /// NotificationsURL keeps the file path.
        /// </summary>
        private string GetOfflineNotifications()
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("Id");
            dt.Columns.Add("Title");
            dt.Columns.Add("Message");
            dt.Columns.Add("Username");
            dt.Columns.Add("CompanyName");
            dt.Columns.Add("UserPhoto", typeof(byte[]));
            dt.Columns.Add("Date", typeof(DateTime));
            dt.Columns.Add("Email");
            dt.Columns.Add("App");
            dt.Rows.Add(1, "Offline Mode", "You are in offline mode.",
                "Mitavan", "Mitavan", null, DateTime.UtcNow.Date, "support@portal.example", "Offline Users");
            NotificationsURL = WriteHTML(dt);
            // WriteHTML returns the path even when writing failed, so a read error here reaches
            // the caller's catch.
            return File.ReadAllText(NotificationsURL);
        }

        /// <summary>
        /// Blanks the cached Id, SS and DataSS while keeping name and company; after this an
        /// offline start with no network reports that the user has not signed in.
        /// </summary>
        private void ClearPW()
        {
            PMUser settings = this.settings.GetUser();
            settings.DataSS = "";
            settings.SS = "";
            settings.Id = "";
            this.settings.SetUser(settings);
        }

        /// <summary>
        /// Checks the license for SoftwareId against the database server's clock and caches every
        /// licensed app's expiry; when several rows match, the first one decides.
        /// </summary>
        private bool Authorize(ProjectCloudContext db)
        {
            var r = dtUserSoftware.Select("SoftwareId=" + SoftwareId.ToString());
            if (r.Count() == 0)
            {
                Message("This software is unauthorized for this user.", true);
                ClearPW();
                return false;
            }
            SoftwareDisplayName = r[0]["Name"].ToString();
            // Server time keeps a wrong local clock from extending the license.
            var snow = db.Database.SqlQuery<DateTime>("SELECT getdate();").AsEnumerable().First();
            DateTime today_date = DateTime.Parse(r[0]["Expiration"].ToString());
            foreach (DataRow dr in dtUserSoftware.Rows)
            {
                PMApp a = new PMApp()
                {
                    Id = Convert.ToInt32(dr["SoftwareId"].ToString()),
                    Name = dr["Name"].ToString(),
                    ExpireDate = DateTime.Parse(dr["Expiration"].ToString())
                };
                // The false flag is passed through to clsSettings unchanged for each row.
                settings.AddApp(a, false);
            }
            return CompareDates(today_date, snow);
        }

        /// <summary>
        /// Returns false only when the license expired a day or more ago, clearing credentials;
        /// TimeSpan.Days truncates, so 20 hours left or 20 hours past both give 0 and count as
        /// today. 1 to 30 days left shows the reminder.
        /// </summary>
        private bool CompareDates(DateTime expire, DateTime serverDate)
        {
            TimeSpan ts = expire - serverDate;
            if (ts.Days == 0)
            {
                if (!Globals.isServer)
                {
                    frmExpired frm = new frmExpired();
                    frm.label1.Text = "Your License Expires Today!";
                    frm.label6.Text = "License Expiring";
                    frm.button1.Text = "Continue";
                    frm.Text = "License Expiring";
                    frm.BringToFront();
                    Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
                    frm.ShowDialog();
                }
                else
                {
                    // Server mode only logs; no dialog is shown.
                    Message(string.Format("Expired: {0} Days Ago", ts.Days.ToString()), false);
                }
                return true;
            }
            else if (ts.Days < 0)
            {
                if (!Globals.isServer)
                {
                    frmExpired frm = new frmExpired();
                    Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
                    frm.BringToFront();
                    frm.ShowDialog();
                }
                else
                {
                    Message(string.Format("Expired: {0} Days Ago", ts.Days.ToString()), false);
                }
                ClearPW();
                return false;
            }
            else if (ts.Days <= 30)
            {
                if (!Globals.isServer)
                {
                    ShowExpiring(ts);
                }
                else
                {
                    Message(string.Format("Expiring in: {0} Days Left", ts.Days.ToString()), false);
                }

                return true;
            }
            else
            {
                //everything is fine
                return true;
            }
        }

        /// <summary>
        /// True when the user has a role with exactly this name; an error is shown and treated as
        /// not in the role.
        /// </summary>
        private bool isRole(string role)
        {
            try
            {
                if (user.AspNetRoles.Where(u => u.Name == role).FirstOrDefault() != null)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                Message(ex.ToString(), true);
            }
            return false;
        }

        /// <summary>
        /// Ends the session: offline modes return true at once, a cached SS of "-2" or server mode
        /// only clears local credentials, otherwise the server stamp is rotated and the login row
        /// is marked signed out before the local cache is dropped.
        /// </summary>
        public async Task<bool> SessionSignOut()
        {
            if (isOffline)
                return true;
            if (isOfflineLicense)
                return true;
            try
            {
                using (var db = new ProjectCloudContext(SoftwareId, "", "", false))
                {
                    if (user_settings.SS == "-2" || Globals.isServer)
                    {
                        ClearPW();
                        return true;
                    }
                    user = db.User;
                    // The new stamp makes any other copy's CheckSingleSession see a mismatch.
                    user.SecurityStamp = Guid.NewGuid().ToString("D");
                    user.SignedOut = true;
                    user.SignedOutDate = DateTime.UtcNow;
                    // Marks the row SetLastLogin wrote; lastLoginId is 0 when no online login row
                    // was recorded in this session.
                    string sql = "UPDATE [dbo].[AspNetLogins] SET [SignedOut]=1,[SignedOutDate]=getdate() WHERE [Id]=@P0";
                    var parameters = new List<object> { lastLoginId }
                    .ToArray();
                    db.Database.ExecuteSqlCommand(sql, parameters);
                    db.SaveChanges();
                }
            }
            catch (Exception e)
            {
                // On failure the local credentials and settings are left in place.
                Message(e.ToString(), true);
                return false;
            }
            ClearPW();
            settings = null;
            return true;
        }

        /// <summary>
        /// Local-only sign-out: the server stamp and login rows are not touched.
        /// </summary>
        public bool ServerSessionSignOut()
        {
            ClearPW();
            settings = null;
            return true;
        }

        /// <summary>
        /// Opens the file exclusively, retrying sharing violations up to FILE_ACCESS_NUM_TRIES
        /// times; any other IO error, or a violation on the last try, is rethrown.
        /// </summary>
        private FileStream HtmlFileStream(string path)
        {
            for (int i = 0; i < FILE_ACCESS_NUM_TRIES; ++i)
            {
                FileStream infoFileStream = null;
                try
                {
                    infoFileStream = new FileStream(path,
                        System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None);
                    return infoFileStream;
                }
                catch (IOException ex)
                {
                    if (infoFileStream != null) infoFileStream.Dispose();
                    if (Marshal.GetHRForException(ex) == SHARING_VIOLATION_HRESULT &&
            i < FILE_ACCESS_NUM_TRIES - 1)
                        System.Threading.Thread.Sleep(FILE_ACCESS_INTERVAL);
                    else throw ex;
                }
            }
            return null;
        }

        private string WriteHTML(DataTable dt)
        {
            // One file per SoftwareId in the temp folder, so separate programs do not share a
            // file.
            string path = PMPointer.GetTempFolder() + string.Format("\\Notifications_{0}.html", SoftwareId);
            try
            {
                try
                {
                    using (var infoFileStream = HtmlFileStream(path))
                    {
                        // OpenOrCreate keeps old content, so the stream is truncated before
                        // writing.
                        infoFileStream.Position = 0;
                        infoFileStream.SetLength(0);
                        // leaveOpen true lets the outer using dispose the file stream after the
                        // writer flushes.
                        using (var file = new StreamWriter(infoFileStream, Encoding.UTF8, 128, true))
                        {
                            file.WriteLine("<!DOCTYPE html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'/></head><style>");
                            file.WriteLine("body { text-align: left; font-family: Sans-serif; font-size: 14px; line-height: 1.5; margin: 0px; background: #f0f0f0; }");
                            file.WriteLine("p { margin: 1em 0; }");
                            file.WriteLine(".card { margin: 10px; background: #fdfefe; border-radius: 4px; font-size: 14px;}");
                            file.WriteLine(".card-content-inner { padding: 16px 16px 8px 16px; position: relative; }");
                            file.WriteLine(".card-content-inner>p:first-child { margin-top: 0;}");
                            file.WriteLine(".card-content-inner>p:last-child { margin-bottom: 0;}");
                            file.WriteLine(".card-content-inner img { max-width: 100%; height: auto; }");
                            file.WriteLine(".card-footer { border-radius: 0 0 2px 2px; font-size: 12px; color: #757575; position: relative; padding: 5px 16px; box-sizing: border-box; display: -webkit-box; display: -ms-flexbox; display: -webkit-flex; display: flex; -webkit-box-pack: justify; -ms-flex-pack: justify; -webkit-justify-content: space-between; justify-content: space-between; -webkit-box-align: center; -ms-flex-align: center; -webkit-align-items: center; align-items: center; }");
                            file.WriteLine(".card-header { display: block; padding: 10px 10px 5px 10px; }");
                            file.WriteLine(".user-name { margin-left: 50px; font-size: 14px; font-weight: 600; }");
                            file.WriteLine(".user-companyname { margin-left: 50px; font-size: 13px; color: #757575; }");
                            file.WriteLine(".profilepic2 { -ms-interpolation-mode: bicubic !important; image-rendering: optimizeQuality !important; max-height: 35px; min-height: 35px; width: auto; height: auto; border-radius: 50%; border: 3px solid rgba(0,0,0,.14); box-sizing: content-box; float: left; }");
                            file.WriteLine("</style><body>");

                            int count = 0;
                            foreach (DataRow dr in dt.Rows)
                            {
                                count++;
                                // A row without photo bytes uses the portal's placeholder image;
                                // bytes are embedded as a base64 data URI.
                                string base64ProfilePic = "https://login.portal.example/images/nouser.png";
                                if (dr["UserPhoto"] != DBNull.Value)
                                {
                                    string b = Convert.ToBase64String((byte[])dr["UserPhoto"]);
                                    base64ProfilePic = string.Format("data:image/jpg;base64,{0}", b);
                                }
                                // Title and Message are inserted into the HTML as they are; Date
                                // goes through DateTime.Parse, whose FormatException is handled
                                // below.
                                file.WriteLine("<div class='card'><div class='card-header'><img src='" + base64ProfilePic + "' class='profilepic2' /><div class='user-name'>" + dr["Title"]?.ToString() + "</div><div class='user-companyname'>" + DateTime.Parse(dr["Date"].ToString()).ToString("D", CultureInfo.InvariantCulture) + "</div></div><hr noshade style='margin: 5px 0px 0px 0px; height: 2px; border: none; color: #f0f0f0; background-color: #f0f0f0;'><div class='card-content'><div class='card-content-inner'>" + dr["Message"].ToString() + "</div></div><hr noshade style='margin: 5px 0px 0px 0px; height: 2px; border: none; color: #f0f0f0; background-color: #f0f0f0;'><div class='card-footer'><div></div></div>\t</div>");
                            }
                            file.WriteLine("</body></html>");
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A partly written file is removed before the error is rethrown to the outer
                    // handlers.
                    try
                    {
                        if (File.Exists(path))
                            File.Delete(path);
                    }
                    catch { }
                    throw ex;
                }
            }
            catch (FormatException ex)
            {
                // A date that cannot be parsed clears credentials and deletes the license file;
                // the path is still returned.
                Message("Unable to read date/time format. Restart to application to try again. Error: " + ex.ToString(), true);
                ClearPW();
                if (settings != null) settings.DeleteLicenseFile();
            }
            catch (Exception ex)
            {
                Message(ex.ToString(), true);
            }
            return path;
        }

        /// <summary>
        /// Returns true when online, or when offline use is still allowed; also sets
        /// isOfflineLicense. Without network, a user who never signed in, a missing last-check
        /// time, a lapsed grace period or a missing app entry each return false.
        /// </summary>
        private bool OfflineCheck()
        {
            if (user_settings.Id == "-1" && user_settings.SS == "-1")
            {
                isOfflineLicense = true;
            }
            if (!CheckInternet())
            {
                //not connected to internet
                if (user_settings.Id == "" && user_settings.SS == "")
                {
                    Message("You have not signed in before. Connect to the internet before use.", true);
                    return false;
                }
                string lic = settings.GetLastCheck();
                // Parsed before the MinValue check below, so that check compares the raw stored
                // text with DateTime.MinValue formatted in the current culture.
                DateTime last_connectToServer = DateTime.Parse(lic);
                if (!isOfflineLicense)
                {
                    if (lic == DateTime.MinValue.ToString())
                    {
                        Message("An internet connection is not available. Connect to the internet before first use.", true);
                        return false;
                    }
                    TimeSpan elapse = DateTime.UtcNow - last_connectToServer;
                    // Grace period of 14 days from the last online check: 10 days ago leaves 4 and
                    // warns, 15 days ago gives -1 and fails.
                    int days = 14 - elapse.Days;
                    if (days < 0)
                    {
                        Message("An internet connection is not available. Connect to the internet before use.", true);
                        return false;
                    }
                    else if (days <= 14)
                    {
                        Message("An internet connection is not available. You have " + days.ToString() + " days to connect to the internet.", true);
                    }
                }
                if (_app == null)
                {
                    Message("No license information is available for this software. Make sure you are connected to the internet before use.", true);
                    return false;
                }
                //read app license
                return true;
            }
            return true;
        }

        /// <summary>
        /// An offline license always counts as no network without touching the last-check time;
        /// GetIsNetworkAvailable only reports that some network interface is up, not that the
        /// server is reachable.
        /// </summary>
        private bool CheckInternet()
        {
            if (isOfflineLicense) return false;
            if (NetworkInterface.GetIsNetworkAvailable())
            {
                // Written in an invariant format that OfflineCheck's DateTime.Parse reads in any
                // culture.
                settings.SetLastCheck(DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                isOffline = false;
                return true;
            }
            else
            {
                Message("NetworkInterface.GetIsNetworkAvailable is false", false);
                isOffline = true;
                return false;
            }
        }

        /// <summary>
        /// Hex address of the first interface that is up and not loopback, or null when there is
        /// none.
        /// </summary>
        private string GetMacAddress()
        {
            return NetworkInterface.GetAllNetworkInterfaces()
                                    .Where(nic => nic.OperationalStatus == OperationalStatus.Up && nic.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                                    .Select(nic => nic.GetPhysicalAddress().ToString()).FirstOrDefault();
        }

        /// <summary>
        /// Reads ProductName from the 32-bit view of the Windows version key; when isWindows11 sees
        /// build 22000 or later, "Windows 10" in that text becomes "Windows 11".
        /// </summary>
        private string GetOSName()
        {
            string registryKey = @"SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion";
            RegistryKey key = Registry.LocalMachine.OpenSubKey(registryKey);
            string osname = "Unknown Operating System";
            if (key?.GetValue("ProductName") != null)
            {
                osname = key.GetValue("ProductName").ToString();
                if (isWindows11())
                {
                    osname = osname.Replace("Windows 10", "Windows 11");
                }
            }
            key?.Close();
            return osname;
        }

        private bool isWindows11()
        {
            string registryKey = @"SOFTWARE\Wow6432Node\Microsoft\Windows NT\CurrentVersion";
            RegistryKey key = Registry.LocalMachine.OpenSubKey(registryKey);
            // int.Parse throws when CurrentBuild is missing or not numeric; GetOSName calls this
            // only after ProductName was found.
            int buildnum = int.Parse(key.GetValue("CurrentBuild") as string);
            key.Close();
            if (buildnum >= 22000) return true;
            else return false;
        }

        private string GetOSArchitecture()
        {
            string programArchitecture = "x86";

            // Only environments architecture that supports x64 if OS's architecture is x64
            if (Environment.Is64BitOperatingSystem)
                programArchitecture = "x64";

            return programArchitecture;
        }

        /// <summary>
        /// Picks the version source by SoftwareId; on error the message box is shown and "0.0.00"
        /// is returned.
        /// </summary>
        private string GetSoftwareVersion()
        {
            var version = "0.0.00";
            var location = "";
            try
            {
                if (SoftwareId == (int)LicenseGUID.BriefcasePro)
                {
                    location = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    // The parent folder's name minus its "app-" prefix; a folder named "app-1.2.3"
                    // gives "1.2.3".
                    version = Directory.GetParent(location).Name.Replace("app-", "");
                }
                else if (SoftwareId == 501)
                {
                    location = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    // For id 501 the whole text of Version.txt beside this assembly is used,
                    // including any line break it contains.
                    version = File.ReadAllText(string.Format("{0}\\Version.txt", location));
                }
                else if ((SoftwareId == (int)LicenseGUID.RevitAppID || SoftwareId == (int)LicenseGUID.InventorAppID || SoftwareId == (int)LicenseGUID.AutoCADAppID))
                {
                    // The three ids listed always report "0.0.00".
                    version = "0.0.00";
                }
                else
                {
                    location = Assembly.GetEntryAssembly().Location;
                    var fileVersion = FileVersionInfo.GetVersionInfo(location);
                    version = string.Format("{0}.{1}.{2}{3}", fileVersion.FileMajorPart, fileVersion.FileMinorPart, fileVersion.FileBuildPart, fileVersion.FilePrivatePart);
                }

            }
            catch (Exception e)
            {
                MessageBox.Show("Cannot get version number of calling application. " + e.ToString());
            }


            return version;
        }

        /// <summary>
        /// Version of this library's own assembly, in the same joined format as GetSoftwareVersion.
        /// </summary>
        private string GetPMAccessVersion()
        {
            var location = Assembly.GetExecutingAssembly().Location;
            var fileVersion = FileVersionInfo.GetVersionInfo(location);
            return string.Format("{0}.{1}.{2}{3}", fileVersion.FileMajorPart, fileVersion.FileMinorPart, fileVersion.FileBuildPart, fileVersion.FilePrivatePart);
        }

        private Image ByteToImage(byte[] byteArray)
        {
            // No photo bytes gives a null image.
            if (byteArray != null)
            {
                // The image reads from its stream for as long as it lives, so the stream stays open.
                Image image = Image.FromStream(new MemoryStream(byteArray));

                return image;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Shows the expiry reminder unless it was snoozed; a missing app entry or reminder date
        /// falls back to MinValue, so the reminder shows.
        /// </summary>
        private void ShowExpiring(TimeSpan ts)
        {
            DateTime expireremindme;
            try
            {
                expireremindme = settings.GetApp(SoftwareId).ExpireRemindMe;
            }
            catch
            {
                expireremindme = DateTime.MinValue;
            }
            if (DateTime.UtcNow.CompareTo(expireremindme) >= 0)
            {
                frmReminder frm = new frmReminder();
                frm.label3.Text = ts.Days.ToString() + " Days Left";
                frm.BringToFront();
                Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
                // OK snoozes the reminder for one day by saving a new reminder time through AddApp
                // with true.
                if (frm.ShowDialog() == DialogResult.OK)
                {
                    PMApp a = settings.GetApp(SoftwareId);
                    a.ExpireRemindMe = DateTime.UtcNow.AddDays(1);
                    settings.AddApp(a, true);
                }
            }
        }

        /// <summary>
        /// Shown non-modally, unlike the dialogs raised during sign-in.
        /// </summary>
        public void ShowExpired()
        {
            Form frm = new frmExpired();
            Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
            frm.Show();
        }

        public void ShowExpiring()
        {
            Form frm = new frmReminder();
            Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
            frm.Show();
        }

        public void ShowCompanyServers()
        {
            Form frm = new frmCompanyServers();
            Globals.SetWindowPos(frm.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, Globals.SWP_NOSIZE);
            frm.Show();
        }

        /// <summary>
        /// Appends a UTC-stamped line to a log under the user's application data, or under common
        /// application data for server and setup; write errors are ignored. Flagged messages become
        /// a message box on clients, or Error plus a LoginErrored event on a server.
        /// </summary>
        public void Message(string mymessage, bool ShowMessage = false)
        {
            string bin_path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + @"\LanleVel";

            if (Globals.isServer || Globals.isSetup)
                bin_path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + @"\LanleVel";

            if (!Directory.Exists(bin_path))
            {
                // Directory creation is outside the try, so a failure here propagates to the
                // caller.
                Directory.CreateDirectory(bin_path);
            }
            try
            {
                using (StreamWriter w = File.AppendText(bin_path + @"\PMAccess.log"))
                {
                    w.WriteLine("{0} ---- {1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), mymessage);
                }
            }
            catch { }

            if (!Globals.isServer)
            {
                if (ShowMessage)
                {
                    MessageBox.Show(mymessage, "PMAccess");

                }
            }
            else
            {
                if (ShowMessage)
                {
                    Console.WriteLine("Trigger Error: " + mymessage);
                    this.Error = mymessage;
                    this.TriggerErrorEvent(this.isAuth, mymessage);
                }
            }
        }

        /// <summary>
        /// Gzip-compresses into memory; on error the message is shown and the input is returned
        /// unchanged.
        /// </summary>
        private byte[] CompressBytes(byte[] raw)
        {
            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    // leaveOpen true keeps ms usable after the gzip stream closes, and closing it
                    // first writes the remaining compressed data before ToArray.
                    using (GZipStream gzip = new GZipStream(ms, CompressionMode.Compress, true))
                    {
                        gzip.Write(raw, 0, raw.Length);
                    }

                    return ms.ToArray();
                }
            }
            catch (Exception ex)
            {
                Message(ex.Message, true);
                return raw;
            }
        }

        /// <summary>
        /// Returns the input unchanged when it lacks the gzip header or decompression fails.
        /// </summary>
        private byte[] DecompressBytes(byte[] zip)
        {
            try
            {
                if (!isGZip(zip))
                    return zip;
                using (MemoryStream src = new MemoryStream(zip))
                {
                    using (MemoryStream dest = new MemoryStream())
                    {
                        using (GZipStream gzip = new GZipStream(src, CompressionMode.Decompress, true))
                        {
                            gzip.CopyTo(dest);
                        }
                        return dest.ToArray();
                    }
                }
            }
            catch (Exception ex)
            {
                Message(ex.Message, true);
                return zip;
            }

        }

        private bool isGZip(byte[] arr)
        {
            // Checks the two-byte gzip header; arrays shorter than two bytes are not gzip.
            return arr.Length >= 2 && arr[0] == 31 && arr[1] == 139;
        }
    }
}
