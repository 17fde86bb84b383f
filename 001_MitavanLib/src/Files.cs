using System.IO;
using System.Threading;

namespace Mitavan.Lib
{
    public class Files
    {
        /// <summary>
        /// Tries up to `retries` times, waiting `waitMs` between tries while the file is in use.
        /// The last failure is thrown. A missing file is no error.
        /// </summary>
        public static void Delete(string path, int retries, int waitMs)
        {
            for (int i = 1; ; i++)
            {
                try
                {
                    if (File.Exists(path))
                    {
                        File.Delete(path);
                    }
                    return;
                }
                catch (IOException) when (i < retries)
                {
                    Thread.Sleep(waitMs);
                }
            }
        }
    }
}
