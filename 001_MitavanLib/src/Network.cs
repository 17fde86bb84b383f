/*
 * Downloads a URL either to a file in a folder or into a string through WebClient, forcing TLS 1.2
 * before each request.
 */
using System;
using System.IO;
using System.Net;
using Mitavan.Lib.IO;

namespace Mitavan.Lib
{
    internal class Network
    {
        public static void DownloadFile(string url, string folderpath)
        {
            try
            {
                // Assigns rather than adds, so from here on the whole process is limited to TLS
                // 1.2.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                using (var client = new WebClient())
                {
                    Folders.Create(folderpath);
                    // The file takes the URL's last path segment as its name, and a file of that
                    // name is overwritten.
                    string fileName = Path.GetFileName(url);
                    string filePath = folderpath + "\\" + fileName;
                    client.DownloadFile(url, filePath);
                }
            }
            catch (Exception)
            {
                // Rethrows unchanged, so callers see the original exception and stack trace.
                throw;
            }
        }

        public static string DownloadString(string url)
        {
            try
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                using (var client = new WebClient())
                {
                    return client.DownloadString(url);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
