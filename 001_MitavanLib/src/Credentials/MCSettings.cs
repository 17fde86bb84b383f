/*
 * Keeps the signed-in user's settings as a small XML document in memory and persists it to a
 * license file encrypted with Windows data protection. The file sits under the user's application
 * data folder, or the machine-wide one in server and setup mode. Initialize must run first: it
 * fixes the mode and paths, then migrates a legacy file, creates a default file or loads the
 * existing one. The typed properties read and write nodes of the in-memory document only, and
 * nothing reaches disk until SaveXML. File access goes through XmlFileStream, which retries while
 * another process holds the file. Failures are logged through Message, which also throws outside
 * server mode.
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Xml;
using Mitavan.Lib.Properties;

namespace Mitavan.Lib.Credentials
{
    public static class MCSettings
    {
        /// <summary>
        /// Per-user defaults; Initialize replaces all four with CommonApplicationData paths and the
        /// ServerLicense name in server or setup mode.
        /// </summary>
        private static string appdata = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        private static string xmlfolder = Path.Combine(appdata, "Mitavan Library Platform");
        private static string xmlpath = Path.Combine(xmlfolder, "License");
        private static string legacyLicense = Path.Combine(appdata, "LanleVel", "License");
        /// <summary>
        /// Null until Initialize; before then GetValue returns null and SetValue throws
        /// NullReferenceException.
        /// </summary>
        private static XmlDocument doc { get; set; }
        public static bool isDebug { get; set; }
        public static bool isServer { get; set; }
        public static bool isSetup { get; set; }

        /// <summary>
        /// Together with the try count, 50 attempts spaced 100 ms apart give about five seconds of
        /// waiting on a locked file.
        /// </summary>
        private static readonly int FILE_ACCESS_INTERVAL = 100; // milliseconds
        private static readonly int FILE_ACCESS_NUM_TRIES = 50; // 5 seconds
        /// <summary>
        /// Compared with the HRESULT of a caught IOException to tell a sharing violation from other
        /// I/O failures.
        /// </summary>
        private static readonly int SHARING_VIOLATION_HRESULT = -2147024864;
        private static bool isInitialized = false;

        /// <summary>
        /// Always call first before reading or writing data
        /// </summary>
        /// <param name="_isDebug"></param>
        /// <param name="_isServer"></param>
        public static void Initialize(bool _isDebug = false, bool _isServer = false, bool _isSetup = false)
        {
            // Once a document exists, a second call returns here, so any flags passed to it are
            // ignored.
            if (isInitialized && doc != null)
                return;
            isDebug = _isDebug;
            isServer = _isServer;
            isSetup = _isSetup;
            doc = new XmlDocument();
            if (isServer || isSetup)
            {
                appdata = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                xmlfolder = Path.Combine(appdata, "Mitavan Library Platform");
                xmlpath = Path.Combine(xmlfolder, "ServerLicense");
                legacyLicense = Path.Combine(appdata, "LanleVel", "ServerLicense");
            }

            if (!Directory.Exists(xmlfolder))
                Directory.CreateDirectory(xmlfolder);

            // Migration runs only when the legacy file exists and the new one does not; once the
            // new file is written, later starts skip this branch.
            if (File.Exists(legacyLicense) && !File.Exists(xmlpath))
            {
                try
                {
                    // The legacy file is decrypted with the legacy entropy. A failed decryption
                    // either throws through Message or yields empty text that LoadXml rejects;
                    // both paths reach the catch below.
                    string legacy = ToInsecureString(DecryptString(File.ReadAllText(legacyLicense), true));
                    XmlDocument legacydoc = new XmlDocument();
                    legacydoc.LoadXml(legacy);
                    // Writes and loads a default document first, so every node the setters below
                    // target exists; SetValue ignores keys that have no node.
                    CreateXML();
                    LoadXML();
                    mcIdLast = legacydoc.SelectSingleNode("user/user_name")?.InnerText;
                    // The password is not carried over, while the session is marked as kept and
                    // previously logged in.
                    mcPassword = "";
                    mcStayLoggedIn = true;
                    // A missing last_run node makes DateTime.Parse throw and abandons the
                    // migration; SaveXML below also overwrites mcStartDate with the current UTC
                    // time.
                    mcStartDate = DateTime.Parse(legacydoc.SelectSingleNode("user/last_run")?.InnerText, CultureInfo.InvariantCulture);
                    mcLoggedInOnce = true;
                    mcWasLoggedIn = true;
                    mcFirstName = legacydoc.SelectSingleNode("user/first_name")?.InnerText;
                    mcLastName = legacydoc.SelectSingleNode("user/last_name")?.InnerText;
                    mcCompany = legacydoc.SelectSingleNode("user/company_name")?.InnerText;
                    dataCollected = false;
                    isPMAccess = true;
                    BriefcaseCache = DateTime.Parse(legacydoc.SelectSingleNode("user/last_run")?.InnerText, CultureInfo.InvariantCulture);
                    ShowNotification = true;
                    SaveXML();
                }
                catch (Exception ex)
                {
                    // Logs the failure; outside server mode Message then throws, so Initialize
                    // leaves isInitialized false.
                    Message(ex.ToString(), true);
                }
            }
            else if (!File.Exists(xmlpath))
            {
                CreateXML();
            }
            else
            {
                LoadXML();
            }
            isInitialized = true;
        }

        private static FileStream XmlFileStream()
        {
            for (int tries = 0; tries < FILE_ACCESS_NUM_TRIES; tries++)
            {
                FileStream xmlFile = null;
                try
                {
                    FileMode fileMode = FileMode.Open;
                    // Can't open the file if it exists but is empty
                    if (File.Exists(xmlpath))
                    {
                        // A zero-length file is passed through DeleteLicenseFile and then opened
                        // with Create, as is a missing file; a file with content is opened as it
                        // is.
                        var fileInfo = new FileInfo(xmlpath);
                        var length = fileInfo.Length;
                        if (length == 0)
                        {
                            DeleteLicenseFile();
                            fileMode = FileMode.Create;
                        }
                    }
                    else
                    {
                        fileMode = FileMode.Create;
                    }

                    var security = new FileSecurity();
                    if (isServer || isSetup)
                    {
                        // Server and setup files grant full control to the world SID, so any
                        // account on the machine can open the shared license file.
                        FileSystemAccessRule rule = new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.FullControl, AccessControlType.Allow);
                        security.AddAccessRule(rule);
                        xmlFile = new FileStream(xmlpath, fileMode, FileSystemRights.FullControl, FileShare.ReadWrite, 4096, FileOptions.None, security);
                    }
                    else
                    {
                        // FileShare.ReadWrite lets other processes keep the file open for reading
                        // and writing at the same time.
                        xmlFile = new FileStream(xmlpath, fileMode, FileAccess.ReadWrite, FileShare.ReadWrite);
                    }
                    return xmlFile;
                }
                catch (IOException e)
                {
                    xmlFile?.Dispose();
                    // Only a sharing violation with tries left is retried after a 100 ms pause;
                    // any other IOException, or one on the last try, is rethrown to the caller.
                    if (Marshal.GetHRForException(e) == SHARING_VIOLATION_HRESULT && tries < FILE_ACCESS_NUM_TRIES - 1)
                    {
                        System.Threading.Thread.Sleep(FILE_ACCESS_INTERVAL);
                        continue;
                    }
                    throw e;
                }
            }
            return null;
        }

        #region Read/Write/Create
        public static bool CreateXML()
        {
            try
            {
                // Builds the default document in memory first, so the same text can be loaded into
                // doc and encrypted for the file.
                var settings = new XmlWriterSettings();
                settings.NewLineOnAttributes = true;
                settings.Indent = true;
                settings.Encoding = Encoding.UTF8;

                using (var ms = new MemoryStream())
                {
                    using (var writer = XmlWriter.Create(ms, settings))
                    {
                        writer.WriteStartElement("user");
                        writer.WriteElementString("mcIdLast", "");
                        writer.WriteElementString("mcPassword", "");
                        writer.WriteElementString("mcStayLoggedIn", "True");
                        // Dates are stored as invariant text in yyyy-MM-dd HH:mm:ss form, the
                        // format the DateTime properties parse, starting at DateTime.MinValue.
                        writer.WriteElementString("mcStartDate", DateTime.MinValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                        writer.WriteElementString("mcLoggedInOnce", "False");
                        writer.WriteElementString("mcWasLoggedIn", "False");
                        writer.WriteElementString("mcUserId", "");
                        writer.WriteElementString("mcFirstName", "");
                        writer.WriteElementString("mcLastName", "");
                        writer.WriteElementString("mcInitials", "");
                        writer.WriteElementString("mcLastChanged", "0");
                        writer.WriteElementString("mcProfileData", "");
                        writer.WriteElementString("mcUserImagePath", "");
                        writer.WriteElementString("mcSessionId", "");
                        writer.WriteElementString("mcCompany", "");
                        writer.WriteElementString("mcCountry", "");
                        writer.WriteElementString("TestEnterprises", "");
                        writer.WriteElementString("mcHijacker", "");
                        writer.WriteElementString("dataCollected", "False");
                        writer.WriteElementString("isPMAccess", "False");
                        writer.WriteElementString("BriefcaseCache", DateTime.MinValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                        writer.WriteElementString("ShowNotification", "True");
                        writer.WriteEndElement();
                        writer.Flush();
                    }
                    string xmlcontent = "";
                    using (StreamReader reader = new StreamReader(ms))
                    {
                        // Rewinds before reading, because the writer left the position at the end
                        // and ReadToEnd would return nothing.
                        ms.Position = 0;
                        xmlcontent = reader.ReadToEnd();
                        reader.Close();
                    }
                    // Replaces the in-memory document with the defaults before the file is
                    // written, so callers see the defaults even if the write fails.
                    doc.LoadXml(xmlcontent);
                    var secure = EncryptString(ToSecureString(xmlcontent));
                    using (FileStream xmlFile = XmlFileStream())
                    {
                        using (StreamWriter w = new StreamWriter(xmlFile, Encoding.UTF8, 128, true))
                        {
                            w.Write(secure);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // In client mode Message throws, so false is returned only in server mode.
                Message(ex.ToString(),true);
                return false;
            }
            return true;
        }

        public static void LoadXML()
        {
            try
            {
                using (FileStream fs = XmlFileStream())
                {
                    fs.Position = 0;
                    using (StreamReader r = new StreamReader(fs, Encoding.UTF8, true, 128, true))
                    {
                        var encrypted = r.ReadToEnd();
                        // An empty file shows a message, is recreated with defaults and is read
                        // again; the return stops this pass from parsing the empty text.
                        if (string.IsNullOrEmpty(encrypted))
                        {
                            System.Windows.Forms.MessageBox.Show("Your license file is blank. Login again to continue.");
                            // Closed before the file is deleted, since deleting a file this stream
                            // still holds open would fail.
                            fs.Close();
                            DeleteLicenseFile();
                            CreateXML();
                            LoadXML();
                            return;
                        }
                        // Decrypts, turns the protected string back into plain text and parses it;
                        // unreadable or invalid content throws into the catch below.
                        var insecure = ToInsecureString(DecryptString(encrypted));
                        doc.LoadXml(insecure);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any read failure discards the file and starts over with defaults; in client mode
                // Message throws after logging, so CreateXML here runs only in server mode.
                DeleteLicenseFile();
                Message("Error reading license file. - " + ex.ToString(), true);
                CreateXML();
            }
        }

        public static void SaveXML()
        {
            // Every save stamps mcStartDate with the current UTC time before the document is
            // written.
            mcStartDate = DateTime.UtcNow;
            using (FileStream xmlFile = XmlFileStream())
            {
                xmlFile.Position = 0;
                // Truncates first, so a shorter document leaves no trailing bytes from the old
                // content.
                xmlFile.SetLength(0);
                using (StreamWriter writer = new StreamWriter(xmlFile, Encoding.UTF8, 128, true))
                {
                    var secure = EncryptString(ToSecureString(doc.OuterXml));
                    writer.Write(secure);
                }
            }
        }

        public static object GetValue(string key)
        {
            if (doc == null)
                return null;
            // Keys are child element names under the root user element: GetValue("mcCompany")
            // reads user/mcCompany, and a missing element gives null.
            XmlNode node = doc.SelectSingleNode("user/" + key);
            if (node != null)
                return node.InnerText;
            return null;
        }

        public static void SetValue(string key, object value)
        {
            XmlNode node = doc.SelectSingleNode("user/" + key);
            if (node != null)
            {
                // Null is stored as empty text, and bools become True or False, which
                // Convert.ToBoolean reads back. A key with no element is ignored, and the change
                // stays in memory until SaveXML.
                if (value == null)
                    value = "";
                node.InnerText = value.ToString();
            }
        }

        public static void ResetMCEncipheredPassword()
        {
            // SetValue writes null as empty text, and only in memory.
            mcPassword = null;
        }

        public static bool DeleteLicenseFile()
        {
            try
            {
                // The last user id survives the reset: it is read before deleting, restored into
                // the fresh defaults, then saved and loaded again.
                string mcid = mcIdLast;
                if (File.Exists(xmlpath))
                    File.Delete(xmlpath);
                CreateXML();
                mcIdLast = mcid;
                SaveXML();
                LoadXML();
            }
            catch (Exception ex)
            {
                Message(ex.ToString(), true);
                // Reached only in server mode, since Message throws otherwise.
                return false;
            }
            return true;
        }

        #endregion Read/Write/Create
        #region Encryption

        /// <summary>
        /// Extra entropy for the data protection calls. Unprotect needs the same bytes that Protect
        /// used, so legacy files must be read with the second array and current files with the
        /// first.
        /// </summary>
        static byte[] entropy = Encoding.Unicode.GetBytes("ENTROPY_PLACEHOLDER");
        static byte[] legacy_entropy = Encoding.Unicode.GetBytes("LEGACY_ENTROPY_PLACEHOLDER");
        /// <summary>
        /// WARNING : FILE CAN BE DEPRECIATED DUE TO CONTAINING USER/MACHINE RELATED ENCRYPTION
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        private static string EncryptString(SecureString input)
        {
            // CurrentUser scope lets only the same Windows account decrypt the file; LocalMachine,
            // used in server and setup mode, lets any account on the machine do so.
            DataProtectionScope scope = DataProtectionScope.CurrentUser;
            if (isServer || isSetup)
                scope = DataProtectionScope.LocalMachine;
            // Text is encoded as UTF-16 before protection and decoded the same way in
            // DecryptString.
            return Convert.ToBase64String(
                ProtectedData.Protect(
                    Encoding.Unicode.GetBytes(ToInsecureString(input)),
                    entropy,
                    scope
                ));
        }

        private static SecureString DecryptString(string encryptedData, bool isLegacyLicense = false)
        {
            try
            {
                byte[] entropy_value = entropy;
                DataProtectionScope scope = DataProtectionScope.CurrentUser;
                if (isServer || isSetup)
                    scope = DataProtectionScope.LocalMachine;
                if (isLegacyLicense)
                    entropy_value = legacy_entropy;
                byte[] decryptedData = ProtectedData.Unprotect(
                        Convert.FromBase64String(encryptedData),
                        entropy_value,
                        scope);
                return ToSecureString(Encoding.Unicode.GetString(decryptedData));
            }
            catch (Exception e)
            {
                // Logs the error; outside server mode Message throws, so the empty result is
                // returned only in server mode.
                Message(e.Message, true);
                return new SecureString();
            }
        }

        private static SecureString ToSecureString(string input)
        {
            SecureString secure = new SecureString();
            foreach (var c in input)
            {
                // Built one character at a time and then made read-only; a null input throws.
                secure.AppendChar(c);
            }
            secure.MakeReadOnly();
            return secure;
        }

        private static string ToInsecureString(SecureString input)
        {
            string returnValue = string.Empty;
            // Copies the secure text into an unmanaged BSTR and builds a managed string from it;
            // finally zeroes and frees the BSTR even if the copy fails.
            IntPtr ptr = Marshal.SecureStringToBSTR(input);
            try
            {
                returnValue = Marshal.PtrToStringBSTR(ptr);
            }
            finally
            {
                Marshal.ZeroFreeBSTR(ptr);
            }
            return returnValue;
        }

        #endregion Encryption

        public static string mcIdLast
        {
            // String settings read as empty when the document or element is missing.
            get { object value = GetValue("mcIdLast"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcIdLast", value); }
        }

        public static string mcPassword
        {
            get { object value = GetValue("mcPassword"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcPassword", value); }
        }

        public static bool mcStayLoggedIn
        {
            // Convert.ToBoolean reads a missing value as false and accepts True or False in any
            // letter case; other text throws FormatException.
            get { return Convert.ToBoolean(GetValue("mcStayLoggedIn")); }
            set { SetValue("mcStayLoggedIn", value); }
        }

        public static DateTime mcStartDate
        {
            // A missing element gives null and throws NullReferenceException here. The setter
            // keeps whole seconds only, and parsing returns an unspecified-kind DateTime even when
            // a UTC time was stored.
            get { return DateTime.Parse(GetValue("mcStartDate").ToString(), CultureInfo.InvariantCulture); }
            set { SetValue("mcStartDate", value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)); }
        }

        public static bool mcLoggedInOnce
        {
            get { return Convert.ToBoolean(GetValue("mcLoggedInOnce")); }
            set { SetValue("mcLoggedInOnce", value); }
        }

        public static bool mcWasLoggedIn
        {
            get { return Convert.ToBoolean(GetValue("mcWasLoggedIn")); }
            set { SetValue("mcWasLoggedIn", value); }
        }

        public static string mcUserId
        {
            get { object value = GetValue("mcUserId"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcUserId", value); }
        }

        public static string mcFirstName
        {
            get { object value = GetValue("mcFirstName"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcFirstName", value); }
        }

        public static string mcLastName
        {
            get { object value = GetValue("mcLastName"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcLastName", value); }
        }

        public static int mcLastChanged
        {
            // A missing element reads as 0; empty text throws FormatException.
            get { return Convert.ToInt32(GetValue("mcLastChanged")); }
            set { SetValue("mcLastChanged", value); }
        }

        public static string mcProfileData
        {
            get { object value = GetValue("mcProfileData"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcProfileData", value); }
        }

        public static string mcUserImagePath
        {
            get { object value = GetValue("mcUserImagePath"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcUserImagePath", value); }
        }

        public static string mcSessionId
        {
            get { object value = GetValue("mcSessionId"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcSessionId", value); }
        }

        public static string mcCompany
        {
            get { object value = GetValue("mcCompany"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcCompany", value); }
        }

        public static string mcCountry
        {
            get { object value = GetValue("mcCountry"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcCountry", value); }
        }

        public static string TestEnterprises
        {
            get { object value = GetValue("TestEnterprises"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("TestEnterprises", value); }
        }

        public static string mcHijacker
        {
            get { object value = GetValue("mcHijacker"); if (value == null) return string.Empty; return value.ToString(); }
            set { SetValue("mcHijacker", value); }
        }

        public static bool dataCollected
        {
            get { return Convert.ToBoolean(GetValue("dataCollected")); }
            set { SetValue("dataCollected", value); }
        }

        public static bool isPMAccess
        {
            get { return Convert.ToBoolean(GetValue("isPMAccess")); }
            set { SetValue("isPMAccess", value); }
        }

        public static DateTime BriefcaseCache
        {
            get { return DateTime.Parse(GetValue("BriefcaseCache").ToString(), CultureInfo.InvariantCulture); }
            set { SetValue("BriefcaseCache", value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)); }
        }

        public static bool ShowNotification
        {
            get { return Convert.ToBoolean(GetValue("ShowNotification")); }
            set { SetValue("ShowNotification", value); }
        }

        /// <summary>
        /// Builds a fresh table on each call with six fixed rows, linking each numeric id to its
        /// package name and display name; pkg and name are string columns.
        /// </summary>
        public static DataTable PackageToSoftware()
        {
            DataTable hm = new DataTable();
            hm.Columns.Add("id", typeof(int));
            hm.Columns.Add("pkg");
            hm.Columns.Add("name");
            hm.Rows.Add(301, "app.clp.spec", "Spec");
            hm.Rows.Add(250, "app.clp.autocadcil", "CI Library for AutoCAD");
            hm.Rows.Add(501, "app.clp.workspace", "Workspace");
            hm.Rows.Add(425, "app.clp.selriliapanelbuilder", "Selrilia Panel Builder");
            hm.Rows.Add(406, "app.clp.zalvovexpanelbuilder", "Zalvovex Panel Builder");
            hm.Rows.Add(903, "app.clp.notify", "Notify");
            return hm;
        }

        public static void Message(string mymessage, bool ShowMessage = false)
        {
            // Builds the log folder from the current mode on each call rather than from xmlfolder.
            string appdata = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mitavan Library Platform");
            if (isServer || isSetup)
                appdata = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Mitavan Library Platform");
            // A failed log write, such as one into a folder Initialize has not yet created, is
            // swallowed.
            try
            {
                using (StreamWriter sw = File.AppendText(Path.Combine(appdata, "MyMitavan.log")))
                {
                    sw.WriteLine("{0} ---- {1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), mymessage);
                }
            }
            catch { }

            // Only server mode suppresses the throw, and setup mode still throws. The thrown
            // Exception carries the message text, so callers' catch-and-return paths run only on
            // the server.
            if (!isServer && ShowMessage)
                throw new Exception(mymessage);
        }
    }
}
