/*
 * Lists software records and publishes a new app file version for one of them, both gated by a
 * password. The constructor compares the password once and keeps the result, and each method
 * checks it and returns an empty table or false on a mismatch. Both methods open a
 * ProjectCloudContext with software id 907, which skips the user login loop, and dispose it when
 * done.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;

    
    public class ProjectSquirrel
    {
        /// <summary>
        /// Set only in the constructor, so a wrong password disables both methods for the object's
        /// lifetime.
        /// </summary>
        private readonly bool isAuth = false;
        public ProjectSquirrel(string password)
        {
            if (password == "<squirrel-password>")
            {
                isAuth = true;
            }
        }
        /// <summary>
        /// Columns are added before the password check, so callers get the same schema whether or
        /// not rows follow. The records are loaded and the context disposed before rows are built.
        /// Alias fills the DisplayName column.
        /// </summary>
        public DataTable GetSoftware()
        {
            DataTable dataTable = new DataTable();
            dataTable.Columns.Add("Id");
            dataTable.Columns.Add("Name");
            dataTable.Columns.Add("Photo", typeof(byte[]));
            dataTable.Columns.Add("DisplayName");
            if (!isAuth)
                return dataTable;

            var aspNetSoftwares = new List<AspNetSoftwares>();
            using (var context = new ProjectCloudContext(907))
            {
                aspNetSoftwares = context.AspNetSoftwares.ToList();
            }

            foreach (var a in aspNetSoftwares)
            {
                dataTable.Rows.Add(a.Id, a.Name, a.Photo, a.Alias);
            }
            return dataTable;
        }

        /// <summary>
        /// Returns false on a password mismatch, a missing local file, or any exception, which is
        /// also shown in a message box. Only the local file's length is used here, and
        /// RemoteFilePath is stored as given.
        /// </summary>
        public bool UpdateSoftware(int Id, string Version, string LocalFilePath, string RemoteFilePath, string Changelog)
        {
            if (!isAuth)
                return false;

            try
            {
                long FileSize = 0;
                if (File.Exists(LocalFilePath))
                {
                    FileInfo fileInfo = new FileInfo(LocalFilePath);
                    FileSize = fileInfo.Length;
                }
                else
                    return false;

                using (var context = new ProjectCloudContext(907))
                {
                    AspNetSoftwares software = context.AspNetSoftwares.Find(Id);
                    // Only the first isApp file is touched. An unknown Id makes Find return null,
                    // so this line throws and the catch handles it.
                    AspNetSoftwaresFiles file = software.AspNetSoftwaresFiles.Where(s => s.isApp == true).FirstOrDefault();
                    if (file == null)
                    {
                        // A new row takes the software's name and id, and is marked active, an app
                        // and a file, and not data related.
                        file = new AspNetSoftwaresFiles();
                        file.FileSize = FileSize;
                        file.Version = Version;
                        // Dates are stored in UTC.
                        file.Date = DateTime.UtcNow;
                        file.FilePath = RemoteFilePath;
                        file.Notes = Changelog;
                        file.isActive = true;
                        file.isApp = true;
                        file.isFile = true;
                        file.Name = software.Name;
                        file.SoftwareId = software.Id;
                        file.isDataRelated = false;
                        context.AspNetSoftwaresFiles.Add(file);
                    }
                    else
                    {
                        // An existing row keeps its flags and name; only size, version, date, path
                        // and notes change.
                        file.FileSize = FileSize;
                        file.Version = Version;
                        file.Date = DateTime.UtcNow;
                        file.FilePath = RemoteFilePath;
                        file.Notes = Changelog;
                    }
                    context.SaveChanges();

                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return false;
            }

            return true;
        }
    }
}
