/*
 * Static helpers that map a price value to a zone number, load images without keeping their files
 * open, convert images to PNG bytes, and replace carriage returns. Others move files, check
 * whether a file opens, detect design-time use and launch a file or URL through the shell.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Mitavan.Lib
{
    public class Utilities
    {
        /// <summary>
        /// Empty text gives 1 and an integer gives itself, so "3" gives 3. "CAD" gives 2 and any
        /// other text gives 1. Null throws on Length.
        /// </summary>
        public static int GetPriceZone(string value)
        {
            if (value.Length == 0)
            {
                return 1;
            }
            int zone;
            if (int.TryParse(value, out zone))
            {
                return zone;
            }
            if (!(value == "CAD"))
            {
                return 1;
            }
            return 2;
        }

        /// <summary>
        /// The file is copied into memory while the stream is open, so it is not kept locked and the
        /// image keeps its bytes for as long as it lives. Read or format errors return null.
        /// </summary>
        public static Image GetImageFromFileNonLocking(string imageFilePath)
        {
            Image image = null;
            try
            {
                using (var stream = new FileStream(imageFilePath, FileMode.Open, FileAccess.Read))
                {
                    var copy = new MemoryStream();
                    stream.CopyTo(copy);
                    image = Image.FromStream(copy);
                }
                return image;
            }
            catch (SystemException)
            {
                return image;
            }
        }

        /// <summary>
        /// Copies the image into a new Bitmap and saves that as PNG, so the bytes are PNG whatever
        /// the source format was.
        /// </summary>
        public static byte[] ImageToByteArray(Image image)
        {
            using (var stream = new MemoryStream())
            {
                var bitmap = new Bitmap(image);
                bitmap.Save(stream, ImageFormat.Png);
                bitmap.Dispose();
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Null becomes an empty string. Every \r is replaced and \n is kept, so "a\r\nb" becomes
        /// "a \nb".
        /// </summary>
        public static string ReplaceCarriageReturn(string inString, string newValue = " ")
        {
            string carriageReturn = "\r";
            if (inString != null)
            {
                if (inString.Contains(carriageReturn))
                {
                    return inString.Replace(carriageReturn, newValue);
                }
            }
            else
            {
                inString = "";
            }
            return inString;
        }

        /// <summary>
        /// Deletes any existing target first and returns false if it is still there; otherwise it
        /// creates the target folder and moves the file. Returns true only when the target exists
        /// and the source is gone. Exceptions from the delete or the move propagate to the caller.
        /// </summary>
        public static bool MoveFile(string from, string to)
        {
            if (File.Exists(to))
            {
                File.Delete(to);
                if (File.Exists(to))
                {
                    return false;
                }
            }
            Directory.CreateDirectory(Path.GetDirectoryName(to));
            File.Move(from, to);
            return File.Exists(to) && !File.Exists(from);
        }

        /// <summary>
        /// Any failure to open the file for reading counts as locked, including a missing file or
        /// denied access.
        /// </summary>
        public static bool IsFileLocked(string path)
        {
            try
            {
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read))
                {
                    stream.Close();
                }
            }
            catch (Exception)
            {
                return true;
            }
            return false;
        }

        public static bool isDesigntime()
        {
            if (LicenseManager.UsageMode == LicenseUsageMode.Designtime)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Opens the path or URL with its associated program. On failure it prints the message and
        /// rethrows, so it never returns false.
        /// </summary>
        public static bool StartProcess(string url)
        {
            try
            {
                new Process { StartInfo = { UseShellExecute = true, FileName = url } }.Start();
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                throw;
            }
        }
    }
}
