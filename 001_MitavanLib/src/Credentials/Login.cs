/*
 * Wraps one MCOverlord instance, created in the constructor, and exposes its profile, extension,
 * session and notification data as properties that read through to it on every access instead of
 * caching. VerifyUserNamePassword drives sign-in: it hooks the instance's status event, calls
 * initMyMitavan and reports the outcome through LoginCompleted. On failure it also records Error
 * and resets the license file through MCSettings. Status messages from the instance are re-raised
 * as this class's LoginStatusChanged, and SessionSignOut unhooks them before logging out.
 */
using Mitavan.Lib.Properties;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Threading.Tasks;

namespace Mitavan.Lib.Credentials
{
    public class Login
    {
        private MCOverlord mylogin;
        public string ServerAddress;
        public int ServerPort;
        public string DataPath;
        public string PrintTemplates;
        /// <summary>
        /// Set only when initMyMitavan fails, from GetError(); a later successful login leaves the
        /// old value in place.
        /// </summary>
        public string Error;

        public Login()
        {
            mylogin = new MCOverlord();
        }

        public delegate void LoginCompleteEventHandler(object sender, LoginCompleteEventArgs e);

        /// <summary>
        /// Raised by VerifyUserNamePassword for both outcomes; isAuth tells success from failure.
        /// </summary>
        public event LoginCompleteEventHandler LoginCompleted;

        public delegate void LoginErroredEventHandler(object sender, LoginCompleteEventArgs e);
        /// <summary>
        /// Raised only through TriggerErrorEvent, with the same argument type as LoginCompleted.
        /// </summary>
        public event LoginErroredEventHandler LoginErrored;

        public delegate void LoginStatusChangedEventHandler(object sender, LoginStatusChangedEventArgs e);
        public event LoginStatusChangedEventHandler LoginStatusChanged;

        public string UserId
        {
            get { return mylogin.profileInfo().uid; }
        }

        public string Email
        {
            get { return mylogin.McId(); }
        }

        public string FirstName
        {
            get { return mylogin.profileInfo().firstName; }
        }

        public string LastName
        {
            get { return mylogin.profileInfo().lastName; }
        }

        public string CompanyName
        {
            get { return mylogin.profileInfo().company; }
        }

        public int CompanyId
        {
            get { return mylogin.profileInfo().companyId; }
        }

        public DataTable dtUserSoftware
        {
            get { return mylogin.profileInfo().dtUserSoftware; }
        }

        public DataTable dtSoftwareFiles
        {
            get { return mylogin.profileInfo().dtSoftwareFiles; }
        }

        public DataTable dtCompanySoftware
        {
            get { return mylogin.profileInfo().dtCompanySoftware; }
        }

        /// <summary>
        /// Builds a new table on every read from the profile's TestEnterprises and numbers rows
        /// from 1: three enterprises get Id 1, 2 and 3, since each Id is the row count before the
        /// add plus one.
        /// </summary>
        public DataTable dtCatalogTesting
        {
            get
            {
                DataTable dt = new DataTable();
                dt.Columns.Add("Id", typeof(int));
                dt.Columns.Add("EnterpriseId", typeof(int));
                foreach (var te in mylogin.profileInfo().TestEnterprises)
                {
                    DataRow dr = dt.NewRow();
                    dr["Id"] = dt.Rows.Count + 1;
                    dr["EnterpriseId"] = te;
                    dt.Rows.Add(dr);
                }
                return dt;
            }
        }

        public DataTable dtCompanySettings
        {
            get { return mylogin.profileInfo().dtCompanySettings; }
        }

        public bool isCompanyAdmin
        {
            get { return mylogin.profileInfo().isCompanyAdmin; }
        }

        public bool isPMAdmin
        {
            get { return mylogin.profileInfo().isPMAdmin; }
        }

        public bool isSupport
        {
            get { return mylogin.profileInfo().isSupport; }
        }

        public string Notifications
        {
            get { return mylogin.Notifications; }
        }

        public List<MyMitavanBriefcasePost2> NotificationsList
        {
            get { return mylogin.NotificationsList; }
        }

        public string NotificationsURL
        {
            get { return mylogin.NotificationsURL; }
        }

        public int SoftwareId
        {
            get { return mylogin.SoftwareId; }
        }

        public string SoftwareName
        {
            get { return mylogin.extensionInfo().Pkg; }
        }

        public string SoftwareDisplayName
        {
            get { return mylogin.extensionInfo().Name; }
        }

        /// <summary>
        /// Loads the file's bytes into memory before decoding, so the image does not keep the file
        /// open; a null path makes File.Exists return false, and the built-in nouser image is
        /// returned.
        /// </summary>
        public Image UserPhoto
        {
            get
            {
                var path = mylogin.profileInfo().userImagePath?.LocalPath;
                if (File.Exists(path))
                    return Image.FromStream(new MemoryStream(File.ReadAllBytes(path)));
                else
                    return Resources.nouser;
            }
        }

        public bool isProjectSpecLicensed
        {
            get { return mylogin.profileInfo().isProjectSpecLicensed; }
        }

        public string DataSecurityStamp
        {
            get { return mylogin.sessionInfo().DataSecurityStamp; }
        }

        public MCProfileInfo ProfileInfo
        {
            get { return mylogin.profileInfo(); }
        }
        public MCExtensionInfo ExtensionInfo
        {
            get { return mylogin.extensionInfo(); }
        }
        public MCSessionInfo SessionInfo
        {
            get { return mylogin.sessionInfo(); }
        }
        public MyMitavanBriefcase BriefcaseInfo
        {
            get { return mylogin.briefcaseInfo(); }
        }

        /// <summary>
        /// Logs the User in to My Mitavan and does a check against their subscription license
        /// </summary>
        /// <param name="softwareId"></param>
        /// <returns></returns>
        public async Task<bool> VerifyUserNamePassword(int softwareId)
        {
            // Passes empty credentials to the full overload; a call with only softwareId binds
            // here rather than to the overload with optional parameters.
            return await VerifyUserNamePassword(softwareId, "", "");
        }

        public async Task<bool> VerifyUserNamePassword(int softwareId, string userName = "", string passWord = "")
        {
            // Removing before adding keeps exactly one subscription however many times this runs,
            // so each status message is forwarded once.
            mylogin.LoginStatusChanged -= Login_LoginStatusChanged;
            mylogin.LoginStatusChanged += Login_LoginStatusChanged;
            if (!mylogin.initMyMitavan(softwareId, userName, passWord))
            {
                Error = mylogin.GetError();
                // Falls back to a fixed text when GetError gives null or empty.
                string err = string.IsNullOrEmpty(Error) ? "Login Failed" : Error;
                TriggerCompleteEvent(false, err);
                // Recreates the license file with defaults while keeping the last user id, as
                // DeleteLicenseFile does; this runs after listeners have already heard of the
                // failure.
                MCSettings.DeleteLicenseFile();
                // The work is synchronous; FromResult gives an already finished task, so the
                // method completes before control returns to the caller.
                return await Task.FromResult(false);
            }
            else
            {
                TriggerCompleteEvent(true, "Login Completed");
                return await Task.FromResult(true);
            }
        }

        /// <summary>
        /// Logs to the console and then raises LoginCompleted; with no subscribers the
        /// null-conditional call does nothing.
        /// </summary>
        public void TriggerCompleteEvent(bool isAuth, string msg)
        {
            LoginCompleteEventArgs e = new LoginCompleteEventArgs();
            e.isAuth = isAuth;
            e.Message = msg;
            Console.WriteLine(string.Format("Triggering Login Complete Event: isAuth: {0} Message: {1}", isAuth, msg));
            LoginCompleted?.Invoke(this, e);
        }

        public void TriggerErrorEvent(bool isAuth, string msg)
        {
            LoginCompleteEventArgs e = new LoginCompleteEventArgs();
            e.isAuth = isAuth;
            e.Message = msg;
            Console.WriteLine(string.Format("Triggering Login Error Event: isAuth: {0} Message: {1}", isAuth, msg));
            LoginErrored?.Invoke(this, e);
        }

        private void TriggerLoginStatusChanged(string message)
        {
            LoginStatusChangedEventArgs e = new LoginStatusChangedEventArgs(message);
            Console.WriteLine("Triggering Login Status Changed Event: " + message);
            LoginStatusChanged?.Invoke(this, e);
        }

        /// <summary>
        /// Forwards each status message from the wrapped instance, so callers subscribe to this
        /// class rather than to the instance.
        /// </summary>
        private void Login_LoginStatusChanged(object sender, LoginStatusChangedEventArgs e)
        {
            TriggerLoginStatusChanged(e.StatusMessage);
        }

        /// <summary>
        /// Runs the check synchronously and wraps the answer in a completed task.
        /// </summary>
        public Task<bool> CheckSingleSession()
        {
            return Task.FromResult(mylogin.CheckSingleSession());
        }

        #region SERVERS
        public bool AddDataServer(int company_id, string data_path, string name)
        {
            return true;
        }
        #endregion

        public async Task<bool> SessionSignOut()
        {
            // Unhooked first, so status messages raised while logging out are not forwarded;
            // VerifyUserNamePassword hooks it again on the next sign-in.
            mylogin.LoginStatusChanged -= Login_LoginStatusChanged;
            return await mylogin.Logout(true);
        }

        private void ShowExpiring(int Days)
        {
            mylogin.ShowExpiring(Days);
        }

        public void ShowExpired()
        {
            mylogin.ShowExpired();
        }

        public void ShowExpiring()
        {
            mylogin.ShowExpiring();
        }

        public void ShowCompanyServers()
        {
            mylogin.ShowCompanyServers();
        }

        public void GotoMyAccount()
        {
            mylogin.GotoMyAccount();
        }

        public void GotoMarketplacePage()
        {
            mylogin.GotoMarketplacePage();
        }

        public void GotoMyDashboard()
        {
            mylogin.GotoMyDashboard();
        }
    }
}
