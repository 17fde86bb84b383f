/*
 * Keeps the signed-in user's details and licensed apps in an XML file, stored per user or, on a
 * server or during setup, machine-wide, and normally encrypted with DPAPI and Base64-encoded. Each
 * user, app and timestamp accessor opens the file through XmlFileStream, which retries while
 * another process holds it, then calls Refresh to decrypt it into the shared XmlDocument. Setters
 * edit that document and call Save on the same open stream before disposing it; getters dispose
 * the stream right after Refresh and read from the in-memory copy. A blank or unreadable file is
 * deleted and replaced by the default skeleton from CreateXML. Errors are appended to a log file
 * beside the license and may be shown in a message box.
 */
using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Security;
using System.Security.AccessControl;
using System.Security.Principal;
using System.IO;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using System.Xml;
using System.Windows.Forms;
namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// Every instance shares the static folder fields, which the constructor reassigns, so the
    /// server/setup switch affects later instances too.
    /// </summary>
    public class clsSettings
    {
        /// <summary>
        /// Client default is the roaming application-data folder; the constructor switches this to
        /// the common (all-users) folder for server or setup runs.
        /// </summary>
        private static string appdata = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
        private static string xmlfolder = appdata + "\\LanleVel";
        /// <summary>
        /// This initializer runs before the constructor body, which overwrites the value with a
        /// different file name in server or setup mode.
        /// </summary>
        internal string xmlpath = xmlfolder + "\\License";
        /// <summary>
        /// In-memory copy of the license, reloaded from disk by Refresh at the start of each
        /// accessor, so edits made by other processes between calls are picked up.
        /// </summary>
        private XmlDocument doc = new XmlDocument();
        /// <summary>
        /// When true the file holds plain XML instead of encrypted text; a file written in one mode
        /// fails to load in the other, and Refresh then deletes and recreates it.
        /// </summary>
        protected bool isDebug = false;
        // -------------------------------------------------------------------------
        // XML file access retry constants.
        // -------------------------------------------------------------------------
        private static readonly int FILE_ACCESS_INTERVAL = 100; // milliseconds.
        /// <summary>
        /// With a 100 ms pause after each of the first 49 sharing violations, a locked file is
        /// waited on for roughly 4.9 seconds before the last attempt's exception is rethrown.
        /// </summary>
        private static readonly int FILE_ACCESS_NUM_TRIES = 50;
        private static readonly int SHARING_VIOLATION_HRESULT = -2147024864;

        /// <summary>
        /// Makes sure the folder exists and, if there is no license file yet, writes the default
        /// skeleton, so every accessor can rely on a parseable file existing.
        /// </summary>
        public clsSettings(bool _isDebug = false)
        {

            isDebug = _isDebug;
            if (Globals.isServer || Globals.isSetup)
            {
                appdata = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                xmlfolder = appdata + "\\LanleVel";
                xmlpath = xmlfolder + "\\ServerLicense";
            }

            if (!Directory.Exists(xmlfolder))
            { Directory.CreateDirectory(xmlfolder); }

            if (!File.Exists(xmlpath))
            { CreateXML(); }
        }

        /// <summary>
        /// Opens the license file for read and write with FileShare.ReadWrite, retrying only on
        /// sharing violations. The caller owns and disposes the returned stream.
        /// </summary>
        private FileStream XmlFileStream()
        {
            for (var i = 0; i < FILE_ACCESS_NUM_TRIES; i++)
            {
                FileStream fs = null;
                try
                {
                    FileMode fmode = FileMode.Open;
                    if (File.Exists(xmlpath) == true)
                    {
                        FileInfo f = new FileInfo(xmlpath);
                        // A zero-length file is deleted and recreated empty here; Refresh then
                        // sees blank content and writes the default skeleton.
                        if (f.Length == 0)
                        {
                            //refresh xml
                            DeleteLicenseFile();
                            fmode = FileMode.Create;
                        }
                    }
                    else
                    {
                        fmode = FileMode.Create;
                    }

                    FileSecurity fsecurity = new FileSecurity();
                    // Server and setup runs attach an access rule giving the world SID full
                    // control, so the shared file in the common folder can be used by other
                    // accounts.
                    if (Globals.isServer || Globals.isSetup)
                    {
                        FileSystemAccessRule pmacRule = new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.FullControl, AccessControlType.Allow);
                        fsecurity.AddAccessRule(pmacRule);
                        fs = new FileStream(xmlpath, fmode, FileSystemRights.FullControl, FileShare.ReadWrite, 4096, FileOptions.None, fsecurity);

                    }
                    else
                    {
                        fs = new FileStream(xmlpath, fmode, FileAccess.ReadWrite, FileShare.ReadWrite);
                    }
                    return fs;
                }
                catch (IOException e)
                {
                    if (fs != null)
                    {
                        fs.Dispose();
                    }

                    // XML file is being used by another process.
                    if (Marshal.GetHRForException(e) == SHARING_VIOLATION_HRESULT && i < FILE_ACCESS_NUM_TRIES - 1)
                    {
                        // Wait and retry.
                        System.Threading.Thread.Sleep(FILE_ACCESS_INTERVAL);
                    }
                    else
                    {
                        // Any IOException other than a sharing violation, or a sharing violation
                        // on the final attempt, propagates to the caller.
                        throw;
                    }
                }
            }

            return null;
        }

        // ==============================================================
        // FUNCTION: CreateXML
        // ==============================================================
        protected bool CreateXML()
        {
            // Builds the default document in memory, encrypts it unless in debug mode, and writes
            // it through XmlFileStream. Returns false and logs, showing a message box, on any
            // failure. It writes from the start without truncating, so callers run it only after
            // the file was deleted or found missing.
            try
            {


                XmlWriterSettings settings = new XmlWriterSettings
                {
                    NewLineOnAttributes = true,
                    Indent = true,
                    Encoding = Encoding.UTF8
                };

                using (var stream = new MemoryStream())
                {
                    using (XmlWriter writer = XmlWriter.Create(stream, settings))
                    {
                        writer.WriteStartElement("user");

                        // last_run records the creation time in UTC; last_check uses
                        // DateTime.MinValue as its "never checked" marker.
                        writer.WriteElementString("last_run", DateTime.UtcNow.ToString());
                        writer.WriteElementString("last_check", DateTime.MinValue.ToString());
                        writer.WriteElementString("user_id", "");
                        writer.WriteElementString("user_ss", "");
                        writer.WriteElementString("data_ss", "");
                        writer.WriteElementString("user_name", "");
                        writer.WriteElementString("first_name", "");
                        writer.WriteElementString("last_name", "");
                        // company_id starts as "0" rather than empty because GetUser converts it
                        // with Convert.ToInt32.
                        writer.WriteElementString("company_id", "0");
                        writer.WriteElementString("company_name", "");


                        // Empty containers that AddApp and SetUser later fill; AddApp, ClearApps
                        // and SetUser assume these elements exist.
                        writer.WriteStartElement("software");
                        writer.WriteEndElement();

                        writer.WriteStartElement("catalog_testing");
                        writer.WriteEndElement();

                        writer.WriteEndElement();
                        writer.Flush();

                    }


                    // The XmlWriter has been disposed at this point, flushing everything into the
                    // memory stream, which is rewound so the whole document is read back as one
                    // string.
                    using (var sr = new StreamReader(stream))
                    {
                        stream.Position = 0;
                        var xmlStuff = sr.ReadToEnd();
                        sr.Close();
                        string temp_xml = "";
                        if (isDebug)
                        {
                            temp_xml = xmlStuff;
                        }
                        else
                        {
                            // Round-trips the XML text through a SecureString into EncryptString,
                            // giving Base64 DPAPI output that Refresh reverses with DecryptString.
                            temp_xml = EncryptString(ToSecureString(xmlStuff));
                        }
                        using (var fs = XmlFileStream())
                        using (var sw = new StreamWriter(fs, Encoding.UTF8, 128, true))
                        {
                            sw.Write(temp_xml);
                        }

                    }

                }
            }
            catch (Exception err)
            {
                Message(err.ToString(), true);

                return false;
            }


            return true;
        }

        /// <summary>
        /// Reads the whole stream from the start into doc. Blank content triggers a message box,
        /// deletion, a fresh skeleton and a recursive reload through a new stream. Any failure,
        /// such as XmlException from the empty text DecryptString returns on a failed decryption,
        /// is logged and shown, and the file is deleted and recreated. In both paths the caller's
        /// stream is closed.
        /// </summary>
        public void Refresh(FileStream fs)
        {
            try
            {
                fs.Position = 0;

                // leaveOpen keeps the caller's stream usable afterwards, so a setter can call Save
                // on it.
                using (var sr = new StreamReader(fs, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 128, leaveOpen: true))
                {
                    var xml = sr.ReadToEnd();

                    if (string.IsNullOrEmpty(xml))
                    {
                        var res = System.Windows.Forms.MessageBox.Show("Your license file is blank. Login again to continue.");
                        fs.Close();
                        DeleteLicenseFile();
                        CreateXML();
                        // If we reach here due to some path causing this call, important to run the refresh again to load the inmemory doc appropriately with the new license/settings file.
                        using (var fs2 = XmlFileStream())
                        {
                            // The recursion ends because CreateXML has just written a non-empty
                            // file; without this reload doc would still hold the previous
                            // contents.
                            Refresh(fs2);
                        }
                    }
                    // Debugging occurs using a normal text based xml file instead of encrypted
                    else if (isDebug)
                    {
                        doc.LoadXml(xml);
                    }
                    else
                    {
                        var xml_tmp = ToInsecureString(DecryptString(xml));
                        doc.LoadXml(xml_tmp);
                    }

                }
            }
            catch (Exception ex)
            {
                fs.Close();
                DeleteLicenseFile();
                Message("Error reading license file. - " + ex.ToString(), true);
                // Unlike the blank-file path, doc is not reloaded here after the default file is
                // rewritten.
                CreateXML();
            }
        }

        /// <summary>
        /// Overwrites the file with the current doc, encrypted unless in debug mode. Truncating
        /// first keeps a shorter new text from leaving trailing bytes of the old one. The stream
        /// stays open for the caller to dispose.
        /// </summary>
        public void Save(FileStream fs)
        {
            fs.Position = 0;
            fs.SetLength(0);
            using (var sw = new StreamWriter(fs, Encoding.UTF8, 128, true))
            {
                if (isDebug)
                {
                    sw.Write(doc.OuterXml);
                }
                else
                {
                    var xml_tmp = EncryptString(ToSecureString(doc.OuterXml));
                    sw.Write(xml_tmp);
                }
            }
        }

        /// <summary>
        /// Loads the file and maps the user element onto a new PMUser, or returns null when there
        /// is no user element. Every child except data_ss and catalog_testing must exist, or
        /// SelectSingleNode returns null and reading InnerText throws.
        /// </summary>
        public PMUser GetUser()
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
            }

            //this should only ever get one.
            XmlNode x = doc.SelectSingleNode("user");

            if (x == null)
            { return null; }

            PMUser tmpusr = new PMUser();
            //if it got set then set the rest. 
            tmpusr.Id = x.SelectSingleNode("user_id").InnerText;
            tmpusr.SS = x.SelectSingleNode("user_ss").InnerText;
            // The null-conditional lets files without a data_ss element load, leaving DataSS null.
            tmpusr.DataSS = x.SelectSingleNode("data_ss")?.InnerText;
            tmpusr.Username = x.SelectSingleNode("user_name").InnerText;
            tmpusr.CompanyName = x.SelectSingleNode("company_name").InnerText;
            // Throws a FormatException if company_id is empty or not an integer; CreateXML writes
            // "0" so fresh files parse.
            tmpusr.CompanyId = Convert.ToInt32(x.SelectSingleNode("company_id").InnerText);
            tmpusr.FirstName = x.SelectSingleNode("first_name").InnerText;
            tmpusr.LastName = x.SelectSingleNode("last_name").InnerText;

            if (x.SelectSingleNode("catalog_testing") != null)
            {
                ArrayList a = new ArrayList();
                foreach (XmlNode n in x.SelectSingleNode("catalog_testing").ChildNodes)
                { a.Add(n.InnerText); }
                // Each child's text becomes one entry, so three enterprise elements yield a
                // three-element string array; without the element, CatalogTesting is not assigned
                // here.
                tmpusr.CatalogTesting = a.ToArray(typeof(string)) as string[];
            }
            return tmpusr;
        }

        /// <summary>
        /// Overwrites all stored user fields from _user within one open of the file. CatalogTesting
        /// must be non-null, because it is enumerated.
        /// </summary>
        public void SetUser(PMUser _user)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                XmlNode x = doc.SelectSingleNode("user");

                //for compatability with earier licenses.
                string[] exist_check = new string[] { "user_id", "user_ss", "data_ss", "user_name", "company_id", "company_name", "first_name", "last_name", "catalog_testing" };
                // Files written with fewer fields get the missing elements appended first, so the
                // assignments below find every node.
                foreach (string check in exist_check)
                {
                    if (x.SelectSingleNode(check) == null)
                    {
                        XmlElement e = doc.CreateElement(check);
                        x.AppendChild(e);
                    }
                }
                x.SelectSingleNode("user_id").InnerText = _user.Id;
                x.SelectSingleNode("user_ss").InnerText = _user.SS;
                x.SelectSingleNode("data_ss").InnerText = _user.DataSS;
                x.SelectSingleNode("user_name").InnerText = _user.Username;
                x.SelectSingleNode("company_id").InnerText = (_user.CompanyId).ToString();
                x.SelectSingleNode("company_name").InnerText = _user.CompanyName;
                x.SelectSingleNode("first_name").InnerText = _user.FirstName;
                x.SelectSingleNode("last_name").InnerText = _user.LastName;

                XmlNode n = x.SelectSingleNode("catalog_testing");
                // RemoveAll clears both child elements and attributes, so the list is fully
                // replaced with one enterprise element per entry, not merged.
                n.RemoveAll();
                foreach (string cat in _user.CatalogTesting) { XmlElement e = doc.CreateElement("enterprise"); e.InnerText = cat; n.AppendChild(e); }


                Save(fs);
            }
        }

        /// <summary>
        /// Updates the app element with a matching app_id, or appends a new one under
        /// user/software. On update, expire_remind_me changes only when setremindme is true. A new
        /// app always starts with the DateTime.MinValue marker, whatever setremindme is.
        /// </summary>
        public void AddApp(PMApp _app, bool setremindme = false)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                XmlNode x = doc.SelectSingleNode("user/software/app[@app_id='" + _app.Id.ToString() + "']");

                if (x != null)
                {
                    x.SelectSingleNode("app_name").InnerText = _app.Name;
                    // Dates are stored with DateTime.ToString under the current culture and read
                    // back by GetApp with DateTime.Parse, so both must run under compatible
                    // cultures.
                    x.SelectSingleNode("expire_date").InnerText = _app.ExpireDate.ToString();
                    XmlNode n = x.SelectSingleNode("expire_remind_me");
                    if (setremindme)
                        n.InnerText = _app.ExpireRemindMe.ToString();
                    else
                        n.InnerText = x.SelectSingleNode("expire_remind_me").InnerText;

                }
                else
                {
                    XmlElement e1 = doc.CreateElement("app");
                    e1.SetAttribute("app_id", _app.Id.ToString());
                    XmlElement e2 = doc.CreateElement("app_name"); e2.InnerText = _app.Name; e1.AppendChild(e2);
                    XmlElement e3 = doc.CreateElement("expire_date"); e3.InnerText = _app.ExpireDate.ToString(); e1.AppendChild(e3);
                    XmlElement e4 = doc.CreateElement("expire_remind_me"); e4.InnerText = DateTime.MinValue.ToString(); e1.AppendChild(e4);

                    doc.SelectSingleNode("user/software").AppendChild(e1);
                }
                Save(fs);
            }
        }

        /// <summary>
        /// Removes the app element with this id if present; the file is rewritten either way.
        /// </summary>
        public void ClearApp(int softwareId)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                XmlNode x = doc.SelectSingleNode("user/software/app[@app_id='" + softwareId.ToString() + "']");

                if (x != null)
                {
                    x.ParentNode.RemoveChild(x);
                }
                Save(fs);
            }
        }

        public void ClearApps()
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                // Empties user/software; because RemoveAll also strips attributes, the element
                // itself stays in place for later AddApp calls.
                doc.SelectSingleNode("user/software").RemoveAll();
                Save(fs);
            }
        }

        public void SetLastRun()
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                // Stored in UTC using the current culture's date format.
                doc.SelectSingleNode("user/last_run").InnerText = DateTime.UtcNow.ToString();
                Save(fs);
            }
        }

        public string GetLastRun()
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
            }

            return doc.SelectSingleNode("user/last_run").InnerText;
        }

        /// <summary>
        /// Stores the caller's string as given, without parsing or validating it.
        /// </summary>
        public void SetLastCheck(string last_check)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                doc.SelectSingleNode("user/last_check").InnerText = last_check;
                Save(fs);
            }
        }

        public string GetLastCheck()
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
            }

            return doc.SelectSingleNode("user/last_check").InnerText;
        }

        /// <summary>
        /// The app must already exist: with no matching app_id, x is null and the next line throws
        /// before anything is saved.
        /// </summary>
        public void SetExpireRemindMe(int softwareId, string expire_remind_me)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
                XmlNode x = doc.SelectSingleNode("user/software/app[@app_id='" + softwareId.ToString() + "']");
                XmlNode n = x.SelectSingleNode("expire_remind_me");
                n.InnerText = expire_remind_me;
                Save(fs);
            }
        }

        /// <summary>
        /// Returns null for an unknown id. Throws if expire_date does not parse, since
        /// DateTime.Parse has no fallback here.
        /// </summary>
        public PMApp GetApp(int softwareId)
        {
            using (var fs = XmlFileStream())
            {
                Refresh(fs);
            }

            XmlNode x = doc.SelectSingleNode("user/software/app[@app_id='" + softwareId.ToString() + "']");

            if (x == null)
            { return null; }

            PMApp tmpapp = new PMApp
            {
                Id = Convert.ToInt32(x.Attributes["app_id"].InnerText),
                Name = x.SelectSingleNode("app_name").InnerText,
                ExpireDate = DateTime.Parse(x.SelectSingleNode("expire_date").InnerText)
            };
            string newdate = x.SelectSingleNode("expire_remind_me").InnerText;
            // The DateTime.MinValue text written by AddApp means "not set"; in that case
            // ExpireRemindMe keeps PMApp's default, which is also DateTime.MinValue.
            if (newdate != DateTime.MinValue.ToString())
            { tmpapp.ExpireRemindMe = DateTime.Parse(newdate); }

            return tmpapp;
        }

        /// <summary>
        /// Encrypts the string's UTF-16 bytes with DPAPI and the class's entropy bytes, returning
        /// Base64. CurrentUser scope ties the client file to one Windows account; server and setup
        /// use LocalMachine so any account on the machine can decrypt the shared file.
        /// DecryptString must use the same scope and entropy.
        /// </summary>
        private string EncryptString(System.Security.SecureString input)
        {
            // If the data came from one scope on your application you'll need to change this to match the same scope when decrypting.
            var scope = DataProtectionScope.CurrentUser;

            if (Globals.isServer || Globals.isSetup)
            {
                scope = DataProtectionScope.LocalMachine;
            }

            //You might get an error for this line if as "System" or "Local Service" but can't get in debug for some reason.
            var encryptedData = ProtectedData.Protect(
                Encoding.Unicode.GetBytes(ToInsecureString(input)), entropy,
                scope);
            return Convert.ToBase64String(encryptedData);
        }

        /// <summary>
        /// Reverses EncryptString. Any failure, such as invalid Base64, a scope mismatch or a file
        /// from another account, is logged and shown, and an empty SecureString is returned;
        /// Refresh then fails to parse it and rebuilds the file.
        /// </summary>
        private SecureString DecryptString(string encryptedData)
        {
            try
            {
                var scope = DataProtectionScope.CurrentUser;

                if (Globals.isServer || Globals.isSetup)
                {
                    scope = DataProtectionScope.LocalMachine;
                }

                var decryptedData = ProtectedData.Unprotect(
                    Convert.FromBase64String(encryptedData), entropy,
                    scope);

                return ToSecureString(Encoding.Unicode.GetString(decryptedData));
            }
            catch (Exception ex)
            {
                this.Message(ex.Message, true);
                return new SecureString();
            }
        }

        /// <summary>
        /// Extra bytes passed to both Protect and Unprotect; changing them makes existing files
        /// undecryptable.
        /// </summary>
        private static byte[] entropy = System.Text.Encoding.Unicode.GetBytes("Have you met Barry");
        /// <summary>
        /// Copies characters one at a time and then makes the result read-only.
        /// </summary>
        static SecureString ToSecureString(string input)
        {
            SecureString secure = new SecureString();
            foreach (char c in input)
            {
                secure.AppendChar(c);
            }
            secure.MakeReadOnly();
            return secure;
        }

        /// <summary>
        /// Copies the secure text into a managed string through an unmanaged BSTR, which is zeroed
        /// and freed in the finally block even if the copy throws.
        /// </summary>
        static string ToInsecureString(SecureString input)
        {
            string returnValue = string.Empty;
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


        /// <summary>
        /// Returns true when the file was deleted or was already absent; on failure it logs, shows
        /// the error, and returns false.
        /// </summary>
        public bool DeleteLicenseFile()
        {
            try
            {
                if (File.Exists(xmlpath))
                { File.Delete(xmlpath); }
            }
            catch (Exception ex)
            {
                Message(ex.ToString(), true);

                return false;
            }

            return true;
        }

        /// <summary>
        /// Appends a UTC-stamped line to a log file in the same folder as the license, choosing the
        /// server folder under the same flags as the constructor. Write failures are swallowed so
        /// logging never throws. The message box appears only when ShowMessage is true and not in
        /// server mode.
        /// </summary>
        public void Message(string mymessage, bool ShowMessage = false)
        {
            string logpath = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\LanleVel";
            if (Globals.isServer || Globals.isSetup)
            {
                logpath = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\LanleVel";
            }

            try
            {
                using (StreamWriter outputFile = File.AppendText(logpath + "\\PMAccess.log"))
                {
                    outputFile.WriteLine("{0} ---- {1}", DateTime.UtcNow.ToString(), mymessage);
                }
            }
            //some of the clients don't seem to be able to write to this folder, but we still need to be able to log 90% of the traffic. 
            catch { }

            if (!Globals.isServer)
            {
                if (ShowMessage)
                {
                    MessageBox.Show(mymessage, "PMAccess");
                }
            }
        }
    }

    /// <summary>
    /// Plain holder for one licensed app as read by GetApp and written by AddApp.
    /// </summary>
    public class PMApp
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public DateTime ExpireDate { get; set; }
        public DateTime ExpireRemindMe { get; set; }

        public PMApp()
        {
        }
    }

}
