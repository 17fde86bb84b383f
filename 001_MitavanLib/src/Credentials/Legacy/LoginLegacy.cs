/*
 * Opens an Entity Framework context whose use depends on a login check that runs when the
 * underlying SQL connection opens. The constructor builds the connection string from the software
 * id and copies stored user values from clsSettings into ss, dss and un. It then hooks the
 * connection's StateChange event and opens the connection itself. On open, the handler loops: it
 * tries SessionValidate with the stored values, then VerifyPassword with the passed credentials or
 * ones typed into a login dialog, until isValid is true or it sets CloseMe and returns. Both
 * checks write session context values on that same connection before they query AspNetUsers.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    using System;
    using System.Data;
    using System.Data.Entity;
    using System.Linq;
    using System.Security.Policy;
    using System.Windows.Forms;
    using Microsoft.AspNet.Identity;
    using Mitavan.Lib.Credentials.UI;

    public partial class ProjectCloudContext : DbContext
    {
        /// <summary>
        /// SetWindowPos flags that ShowLogin combines so the dialog becomes topmost without its
        /// size or position changing.
        /// </summary>
        private const uint SWP_NOSIZE = 0x0001;
        private const uint SWP_NOMOVE = 0x0002;

        private clsSettings settings;

        /// <summary>
        /// SoftwareId picks the database login in GetConnectionString, and the value 907 skips the
        /// login loop. userName and passWord are read only when isMyMitavan is true or
        /// Globals.isServer is set. The connection opens at the end, so all validation runs inside
        /// this constructor. Callers read isValid, CloseMe and Error after it returns.
        /// </summary>
        public ProjectCloudContext(int SoftwareId, string userName = "", string passWord = "", bool isMyMitavan = false) : base(GetConnectionString(SoftwareId))
        {
            settings = new clsSettings(false);
            PMUser user = settings.GetUser();
            ss = user.SS;
            dss = user.DataSS;
            un = user.Username;
            var UserId = user.Id;
            var Software = settings.GetApp(SoftwareId);

            // Debug has an empty body, so the SQL text that EF logs goes nowhere.
            Database.Log = msg => Debug(msg);
            Database.Connection.StateChange += (sender, args) =>
            {
                if (args.CurrentState == ConnectionState.Open)
                {
                    // Software id 907 is marked valid up front, so the loop below never runs for
                    // it.
                    if (SoftwareId == 907)
                        this.isValid = true;
                    // Each pass retries the checks. A desktop client that is not in isMyMitavan
                    // mode shows the error and reopens the dialog after a failure, so the loop
                    // ends only on success or Cancel.
                    while (!isValid)
                    {
                        // Stored values are tried first on every pass, and an empty ss or un skips
                        // straight to the password checks.
                        if (ss != "" && un != "")
                            isValid = SessionValidate((System.Data.SqlClient.SqlConnection)sender, un, ss, dss);
                        if (isMyMitavan)
                        {
                            if (!isValid)
                                isValid = VerifyPassword((System.Data.SqlClient.SqlConnection)sender, userName, passWord);
                        }

                        else
                        {
                            // On a client, the dialog's credentials go to VerifyPassword. Cancel
                            // sets CloseMe and returns with isValid still false.
                            if (!Globals.isServer && !isValid)
                                if (ShowLogin() == DialogResult.OK)
                                {
                                    isValid = VerifyPassword((System.Data.SqlClient.SqlConnection)sender, un, pw);
                                }
                                else
                                {
                                    this.CloseMe = true;
                                    return;
                                }
                            // In server mode no dialog is shown, and the constructor's userName
                            // and passWord are checked instead.
                            if (Globals.isServer && !isValid)
                                isValid = VerifyPassword((System.Data.SqlClient.SqlConnection)sender, userName, passWord);
                        }

                        // Error is set on each failed pass. Server callers stop at once with
                        // CloseMe true, and isMyMitavan clients stop after seeing the message.
                        if (!isValid)
                        {
                            this.Error = "User or Password doesnt match";
                            if (Globals.isServer)
                            {
                                this.CloseMe = true;
                                return;
                            }
                            else
                            {
                                System.Windows.Forms.MessageBox.Show(this.Error);
                                if (isMyMitavan)
                                {
                                    this.CloseMe = true;
                                    return;
                                }
                            }
                        }
                        else
                            this.CloseMe = false;
                    }
                }
            };
            Database.Connection.Open();
        }

        /// <summary>
        /// Shared result of the login checks, written by the handler, SessionValidate and
        /// VerifyPassword, and read as the loop condition.
        /// </summary>
        public bool isValid = false;

        /// <summary>
        /// User row matched by email in the latest SessionValidate or VerifyPassword call; each of
        /// them resets it to null first.
        /// </summary>
        public AspNetUsers User { get; set; }

        /// <summary>
        /// When set to true, indicated to the calling calling thread to call CLOSE on its form,
        /// as state of user (password or account) is no-longer valid
        /// </summary>
        public bool CloseMe { get; set; }

        void Debug(string msg)
        {
        }

        /// <summary>
        /// Wraps a SQL client string for the pmaccess catalog in an entity connection string that
        /// names the LoginModel metadata resources. The SQL string uses pooling, multiple active
        /// result sets and three reconnect retries. Id 907 switches to a separate database login,
        /// and every other id shares the default one.
        /// </summary>
        static string GetConnectionString(int SoftwareId)
        {
            string UserID = "clp";
            string PW = "<db-password>";
            if (SoftwareId == 907)
            {
                UserID = "clpsc";
                PW = "<sc-db-password>";
            }
                    
            var connectionBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder();
            connectionBuilder.InitialCatalog = "pmaccess";
            connectionBuilder.DataSource = "pmaccess.db.example,60294";
            connectionBuilder.UserID = UserID;
            connectionBuilder.Password = PW;
            connectionBuilder.PersistSecurityInfo = true;
            connectionBuilder.MultipleActiveResultSets = true;
            connectionBuilder.ConnectRetryCount = 3;
            connectionBuilder.Pooling = true;
            connectionBuilder.ApplicationName = "PMAccess";

            var entityBuilder = new System.Data.Entity.Core.EntityClient.EntityConnectionStringBuilder();
            entityBuilder.Metadata = "res://*/Credentials.PMAccess.LoginModel.csdl|res://*/Credentials.PMAccess.LoginModel.ssdl|res://*/Credentials.PMAccess.LoginModel.msl";
            entityBuilder.Provider = "System.Data.SqlClient";
            entityBuilder.ProviderConnectionString = connectionBuilder.ConnectionString;
            return entityBuilder.ConnectionString;
        }

        public string Error { get; set; }

        /// <summary>
        /// Copied from the settings user in the constructor and passed to SessionValidate.
        /// </summary>
        public string ss = "";
        public string dss = "";

        /// <summary>
        /// Prefilled into the login dialog, and replaced by the typed values when the dialog
        /// returns OK.
        /// </summary>
        string un = "";
        string pw = "";

        /// <summary>
        /// Focuses the password box when a user name is already known, and forces the window
        /// topmost before showing it modally. Only an OK result stores the typed values; every
        /// other result maps to Cancel.
        /// </summary>
        private DialogResult ShowLogin()
        {
            Credentials.UI.frmLogin login = new Credentials.UI.frmLogin();
            login.txtUN.Text = un;
            login.txtPW.Text = pw;
            if (login.txtUN.Text.Length > 0)
                login.txtPW.Select();
            else
                login.txtUN.Select();
            Globals.SetWindowPos(login.Handle, Globals.HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE | SWP_NOMOVE);
            if (login.ShowDialog() == DialogResult.OK)
            {
                this.un = login.txtUN.Text;
                this.pw = login.txtPW.Text;
                return DialogResult.OK;
            }
            else
                return DialogResult.Cancel;
        }

        /// <summary>
        /// Sets the email in the session context, then reads a hash from the argument-less
        /// dbo.GetHash() run as user clp2. A DBNull result or a failed ASP.NET Identity hash check
        /// returns false. On success, the email and the stored hash (not the plain password) are
        /// put into the session context before AspNetUsers is queried, and isValid follows whether
        /// a row is found.
        /// </summary>
        private bool VerifyPassword(System.Data.SqlClient.SqlConnection sender, string un, string pw)
        {
            User = null;
            var command = sender.CreateCommand();
            command.CommandType = CommandType.Text;
            command.CommandText = "exec sp_set_session_context 'email', @email;";
            command.Parameters.AddWithValue("@email", un ?? "");
            command.ExecuteNonQuery();
            // The command object is reused, and the next statement takes no parameters.
            command.Parameters.Clear();
            command.CommandText = "EXECUTE AS USER = 'clp2' SELECT [dbo].[GetHash](); REVERT;";
            object o = command.ExecuteScalar();
            if (!DBNull.Value.Equals(o))
            {
                var s = o.ToString();
                var passwordHasher = new PasswordHasher();
                if (passwordHasher.VerifyHashedPassword(s, pw) == PasswordVerificationResult.Success)
                {
                    command.CommandText = "exec sp_set_session_context 'email', @email; exec sp_set_session_context 'password', @password; ";
                    command.Parameters.AddWithValue("@email", un ?? "");
                    command.Parameters.AddWithValue("@password", s);
                    command.ExecuteNonQuery();
                    // This query runs only after both session context values are set on this
                    // connection.
                    User = this.AspNetUsers.Where(u => u.Email == un).FirstOrDefault();
                    if (User != null)
                        isValid = true;
                    else
                        this.isValid = false;
                    return isValid;
                }
            }
            return false;
        }

        /// <summary>
        /// Sets 'ss' in the session context. On a server the command text and parameter are
        /// replaced, so only 'dss' is set. It then looks up AspNetUsers by email and sets isValid,
        /// User and CloseMe together: a found row means valid and not closing, and none means
        /// invalid with CloseMe true.
        /// </summary>
        private bool SessionValidate(System.Data.SqlClient.SqlConnection sender, string un, string ss, string dss)
        {
            this.isValid = false;
            this.User = null;
            var command = sender.CreateCommand();
            command.CommandType = CommandType.Text;
            command.CommandText = "exec sp_set_session_context 'ss', @ss; ";
            command.Parameters.AddWithValue("@ss", ss ?? "");
            if (Globals.isServer)
            {
                command.Parameters.Clear();
                command.CommandText = "exec sp_set_session_context 'dss', @dss; ";
                command.Parameters.AddWithValue("@dss", dss ?? "");
            }
            command.ExecuteNonQuery();

            this.User = this.AspNetUsers.Where(u => u.Email == un).FirstOrDefault();
            if (User != null)
            {
                this.isValid = true;
                CloseMe = false;
            }
            else
            {
                this.isValid = false;
                CloseMe = true;
            }
            return this.isValid;
        }
    }

    /// <summary>
    /// Event data carrying an authentication flag and a message.
    /// </summary>
    public class LoginCompleteEventArgs: EventArgs
    {
        public bool isAuth { get; set; }
        public string Message { get; set; }
    }
}
