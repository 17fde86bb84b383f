/*
 * Reads the current user's identity from an encrypted license file in a folder under the roaming
 * application data directory. GetUser opens the file exclusively with retries, Refresh decrypts it
 * with DPAPI for the current Windows user and loads the XML into a document kept on the instance,
 * and the user element's children are copied into a UserInformation. Errors go to a log through
 * Message and may also be shown in a message box.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Xml;

namespace Mitavan.Lib.Credentials
{
    class PMAccess
    {
        private static readonly int FILE_ACCESS_INTERVAL = 100;
        private static readonly int FILE_ACCESS_NUM_TRIES = 50;
        static readonly int SHARING_VIOLATION_HRESULT = unchecked((int)0x80070020);

        private static string appdata = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        private static string xmlfolder = Path.Combine(appdata, "Mitavan Library Platform");

        internal string xmlpath = Path.Combine(xmlfolder, "License");
        /// <summary>
        /// The document persists between calls, so a failed read leaves the previously loaded XML
        /// in place.
        /// </summary>
        private XmlDocument doc = new XmlDocument();

        /// <summary>
        /// Extra entropy passed to Unprotect; the data can be read only with the same bytes and the
        /// same Windows user.
        /// </summary>
        private static byte[] entropy = System.Text.Encoding.Unicode.GetBytes("ENTROPY_PLACEHOLDER");

        public PMAccess()
        {
        }
        /// <summary>
        /// Opens the license file exclusively, creating an empty one if absent; sharing violations
        /// are retried up to 50 times 100 ms apart, and other IO errors are rethrown.
        /// </summary>
        private FileStream XmlFileStream()
        {
            for (int i = 0; i < FILE_ACCESS_NUM_TRIES; ++i)
            {
                FileStream fs = null;
                try
                {
                    fs = new FileStream(xmlpath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
                    return fs;
                }
                catch (IOException e)
                {
                    if (fs != null)
                    {
                        fs.Dispose();
                    }

                    if (Marshal.GetHRForException(e) == SHARING_VIOLATION_HRESULT && i < FILE_ACCESS_NUM_TRIES - 1)
                    {
                        System.Threading.Thread.Sleep(FILE_ACCESS_INTERVAL);
                        continue;
                    }

                    throw e;
                }
            }

            return null;
        }

        public void Refresh(FileStream fs)
        {
            try
            {
                fs.Position = 0;
                using (StreamReader sr = new StreamReader(fs, Encoding.UTF8, true, 128, true))
                {
                    string xml = sr.ReadToEnd();
                    if (xml.Length > 0)
                    {
                        // The file text is Base64; if decryption fails DecryptString yields an
                        // empty string, LoadXml of that throws, and the catch below reports it.
                        string instr = ToInsecureString(DecryptString(xml));
                        doc.LoadXml(instr);
                    }
                }
            }
            catch (Exception ex)
            {
                Message("Error reading license file. - " + ex.ToString(), true);
            }
        }

        public UserInformation GetUser()
        {
            using (FileStream fs = XmlFileStream())
            {
                Refresh(fs);
                // A file that was empty, including one just created by OpenOrCreate, gives a
                // placeholder user named after the machine.
                if (fs.Length <= 0)
                {
                    return new UserInformation() { Id = Environment.MachineName, Username = Environment.MachineName };
                }
            }

            XmlNode userInformation;
            if (doc.SelectSingleNode("user") != null)
            {
                userInformation = doc.SelectSingleNode("user");
            }
            else
            {
                // Null when the decrypted XML has no top-level user element.
                return null;
            }

            // Each child element must exist; a missing one makes SelectSingleNode return null and
            // InnerText throw NullReferenceException. mcIdLast becomes the Username.
            string mcid = userInformation.SelectSingleNode("mcUserId").InnerText;
            string username = userInformation.SelectSingleNode("mcIdLast").InnerText;
            string firstName = userInformation.SelectSingleNode("mcFirstName").InnerText;
            string lastName = userInformation.SelectSingleNode("mcLastName").InnerText;

            UserInformation uif = new UserInformation();

            uif.Id = mcid;
            uif.Username = username;
            uif.FirstName = firstName;
            uif.LastName = lastName;


            return uif;
        }

        private System.Security.SecureString DecryptString(string encryptedData)
        {
            try
            {
                DataProtectionScope scope = DataProtectionScope.CurrentUser;
                // Base64-decodes, then unprotects with the current-user scope and reads the
                // plaintext as UTF-16. Any failure is logged, shown, and turned into an empty
                // SecureString.
                byte[] decryptedData = ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), entropy, scope);
                return ToSecureString(Encoding.Unicode.GetString(decryptedData));
            }
            catch (Exception ex)
            {
                Message(ex.Message, true);
                return new System.Security.SecureString();
            }
        }



        /// <summary>
        /// Copies the secure string into an unmanaged BSTR, reads it back as a managed string, and
        /// zeroes and frees the BSTR even if reading fails.
        /// </summary>
        private static string ToInsecureString(System.Security.SecureString input)
        {
            string returnValue = string.Empty;
            IntPtr ptr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(input);
            try
            {
                returnValue = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(ptr);
            }
            finally
            {
                System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(ptr);
            }
            return returnValue;
        }

        private static System.Security.SecureString ToSecureString(string input)
        {
            System.Security.SecureString secure = new System.Security.SecureString();
            foreach (char c in input)
            {
                secure.AppendChar(c);
            }

            secure.MakeReadOnly();
            return secure;
        }

        public void Message(string mymessage, bool ShowMessage = false)
        {
            try
            {
                // Appends one timestamped UTC line; any write error, such as a missing Logs
                // folder, is swallowed so logging never throws.
                using (StreamWriter sw = File.AppendText(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Mitavan Library Platform\\Logs\\PMAccess.log"))
                {
                    sw.WriteLine("{0} ---- {1}", DateTime.UtcNow.ToString(), mymessage);
                }
            }
            catch
            {

            }

            if (ShowMessage)
                MessageBox.Show(mymessage, "PMAccess");

        } // message
    } // PMAccess

    /// <summary>
    /// GetUser fills only Id, Username, FirstName and LastName; the other properties keep their
    /// defaults.
    /// </summary>
    public class UserInformation
    {
        public UserInformation()
        {
        }
        public string Id { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Email { get; set; }
        public System.Drawing.Image Photo { get; set; }
        public string[] CatalogTesting { get; set; }
    }
} // Mitavan.Lib.Credentials
