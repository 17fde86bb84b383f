using System;
using System.IO;

namespace Mitavan.Lib.IO
{
    public class Folders
    {
        public static void Create(string path)
        {
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
        }

        /// <summary>
        /// True when the folder is gone afterwards, also when it did not exist. A failure, e.g. a
        /// non-empty folder without recursive, gives false.
        /// </summary>
        public static bool Delete(string path, bool recursive)
        {
            try
            {
                if (Directory.Exists(path))
                {
                    Directory.Delete(path, recursive);
                }
                return !Directory.Exists(path);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
