/*
 * Resolves the library's shared folders and keeps a small XML pointer file that stores the data
 * folder and a multi-user value. The static paths are chained from the public folder. The getters
 * read the pointer file, creating it with default values first when it is missing. The save
 * methods rewrite one element, adding it when it is absent. Server names and ports are fixed
 * constants, and a marker file in the user's application data folder switches debug mode on.
 */
using System;
using System.IO;
using System.Xml;

namespace Mitavan.Lib
{
    public class PMPointer
    {
        public const string GetDefaultDBAddress = "";
        /// <summary>
        /// Fixed host and port pairs. As compile-time constants they are copied into each assembly
        /// that uses them, at the time that assembly is built.
        /// </summary>
        public const string GetDefaultDBPort = "53697";
        public const string GetAWSServer = "db.example";
        public const string GetAWSPort = "53697";
        public const string GetPMAccessServer = "access-db.example";
        public const string GetPMAccessPort = "60294";
        public const string GetPMServer = "remote.example";
        public const string GetPMServerPort = "53697";

        /// <summary>
        /// The parent of the common Documents folder. Where there is none (Linux), the folder the
        /// PUBLIC environment variable names, which is the same folder on Windows.
        /// </summary>
        public static string GetPublicFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) == "" ? Environment.GetEnvironmentVariable("PUBLIC") : Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments));
        /// <summary>
        /// Static fields initialize in textual order, so each path here relies on the one above it
        /// already being set. Moving GetPublicFolder below them would build these paths without the
        /// public folder.
        /// </summary>
        public static string GetPMFolder = string.Format("{0}\\LanleVel", GetPublicFolder);
        public static string GetDefaultDataPath = string.Format("{0}\\Data", GetPMFolder);
        public static string GetDefaultCatalogDataPath = string.Format("{0}\\MySQL\\MySQL Server 5.6\\Data", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
        /// <summary>
        /// Written into a new pointer file, and returned when the MultiUser element is missing.
        /// </summary>
        public static int GetDefaultMultiUser = -1;
        /// <summary>
        /// The file's root element is Paths, holding the Data and MultiUser elements.
        /// </summary>
        public static string GetPointerPath = string.Format("{0}\\PMPointer.xml", GetPMFolder);

        /// <summary>
        /// Reads Paths/Data from the pointer file, creating the file first when needed, and falls
        /// back to the default data folder when that element is absent. The XPath starts at the
        /// document, so a file whose root is not Paths also gives the default.
        /// </summary>
        public static string GetDataPath()
        {
            if (!File.Exists(GetPointerPath))
            {
                CreatePointerXML();
            }
            var doc = new XmlDocument();
            doc.Load(GetPointerPath);
            string dataPath = GetDefaultDataPath;
            XmlNode node = doc.SelectSingleNode("Paths/Data");
            if (node != null)
            {
                dataPath = node.InnerText;
            }
            return dataPath;
        }

        public static string GetMasterDBPath()
        {
            // The path goes to native SQLite in a Data Source, where only the platform separator works.
            return string.Format("{0}\\master.db", GetDataPath()).Replace('\\', Path.DirectorySeparatorChar);
        }

        /// <summary>
        /// Follows the same pattern as GetDataPath for the MultiUser element. Text that is not an
        /// integer, including an empty element, makes Convert.ToInt32 throw.
        /// </summary>
        public static int GetMultiUser()
        {
            if (!File.Exists(GetPointerPath))
            {
                CreatePointerXML();
            }
            var doc = new XmlDocument();
            doc.Load(GetPointerPath);
            int multiUser = GetDefaultMultiUser;
            XmlNode node = doc.SelectSingleNode("Paths/MultiUser");
            if (node != null)
            {
                multiUser = Convert.ToInt32(node.InnerText);
            }
            return multiUser;
        }

        /// <summary>
        /// Each per-enterprise path is the data path, then the enterprise id, then a subfolder, for
        /// example D:\Data\E1\Files. The pointer file is read on every call, and nothing is created
        /// on disk.
        /// </summary>
        public static string GetFilesPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Files", GetDataPath(), EnterpriseID);
        }

        public static string GetMaterialsPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Materials", GetDataPath(), EnterpriseID);
        }

        public static string GetSwatchesPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Swatches", GetDataPath(), EnterpriseID);
        }

        public static string GetImagesPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Images", GetDataPath(), EnterpriseID);
        }

        public static string GetSymbolsPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Symbols", GetDataPath(), EnterpriseID);
        }

        public static string Get2DSymbolsPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Symbols\\2D", GetDataPath(), EnterpriseID);
        }

        public static string Get3DSymbolsPath(string EnterpriseID)
        {
            return string.Format("{0}\\{1}\\Symbols\\3D", GetDataPath(), EnterpriseID);
        }

        public static string GetLogosPath()
        {
            return string.Format("{0}\\logos", GetPMFolder);
        }

        /// <summary>
        /// Per user, unlike the shared folders above.
        /// </summary>
        public static string GetCatalogsActiveFolder()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\LanleVel\\CatalogReader";
        }

        public static string GetCatalogsActivePath()
        {
            return string.Format("{0}\\Active_Catalogs.xml", GetCatalogsActiveFolder());
        }

        public static string GetTempFolder()
        {
            // GetTempPath already ends with a separator, so none is added before the folder name.
            // The folder is created on first use.
            string folder = string.Format("{0}Configura Library Platform\\Temp", Path.GetTempPath());
            if (!Directory.Exists(folder))
            {
                Directory.CreateDirectory(folder);
            }
            return folder;
        }

        public static void SaveDataPath(string FolderPath)
        {
            UpdatePointer(FolderPath, "Data");
        }

        public static void SaveMultiUser(int MultiUser)
        {
            UpdatePointer(Convert.ToString(MultiUser), "MultiUser");
        }

        /// <summary>
        /// Looks for Node as a direct child of the root, whatever the root's name. It appends a new
        /// element holding the value when there is none, otherwise it replaces the text, then saves
        /// the whole file; for example, SaveMultiUser(2) stores "2".
        /// </summary>
        private static void UpdatePointer(string FolderPath, string Node)
        {
            if (!File.Exists(GetPointerPath))
            {
                CreatePointerXML();
            }
            var doc = new XmlDocument();
            doc.Load(GetPointerPath);
            XmlNode node = doc.DocumentElement.SelectSingleNode(Node);
            if (node == null)
            {
                XmlElement element = doc.CreateElement(Node);
                XmlText text = doc.CreateTextNode(FolderPath);
                doc.DocumentElement.AppendChild(element);
                // LastChild is the element appended just above, so the text ends up inside it.
                doc.DocumentElement.LastChild.AppendChild(text);
            }
            else
            {
                node.InnerText = FolderPath;
            }
            doc.Save(GetPointerPath);
        }

        public static bool PMPointerExists()
        {
            return File.Exists(GetPointerPath);
        }

        /// <summary>
        /// Creates the folder if needed and overwrites any existing pointer file with the defaults,
        /// so saved paths and values are lost.
        /// </summary>
        public static void CreatePointerXML()
        {
            if (!Directory.Exists(GetPMFolder))
            {
                Directory.CreateDirectory(GetPMFolder);
            }
            if (File.Exists(GetPointerPath))
            {
                File.Delete(GetPointerPath);
            }
            var settings = new XmlWriterSettings();
            settings.Indent = true;
            using (XmlWriter writer = XmlWriter.Create(GetPointerPath, settings))
            {
                writer.WriteStartDocument();
                writer.WriteStartElement("Paths");
                writer.WriteElementString("Data", string.Format("{0}\\Data", GetPMFolder));
                writer.WriteElementString("MultiUser", Convert.ToString(GetDefaultMultiUser));
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }
        }

        public static void RemovePointerXML()
        {
            if (File.Exists(GetPointerPath))
            {
                File.Delete(GetPointerPath);
            }
        }

        /// <summary>
        /// The presence of this file alone is the debug flag; its content is never read.
        /// </summary>
        private static string GetDebugFilePath()
        {
            return string.Format("{0}\\Configura Library Platform\\debug", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData));
        }

        public static bool isDebug()
        {
            return File.Exists(GetDebugFilePath());
        }

        /// <summary>
        /// Creates the folder if needed and writes an empty marker file.
        /// </summary>
        public static void WriteDebugFile()
        {
            if (!File.Exists(GetDebugFilePath()))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(GetDebugFilePath()));
                File.WriteAllText(GetDebugFilePath(), "");
            }
        }

        public static void RemoveDebugFile()
        {
            try
            {
                if (File.Exists(GetDebugFilePath()))
                {
                    File.Delete(GetDebugFilePath());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
