/*
 * Converts image files into gzip-compressed, AES-CBC-encrypted ".mat" files and back, and crops or
 * scales image folders into PNG swatches bounded by 256×256. Encryption compresses and then
 * encrypts, and decryption reverses both steps, with key and IV derived from the same phrase and
 * salt on every call. Folder methods raise Progress once per file with a running count and the
 * total; EncryptFolder does so from worker threads. Most failures are reported by message box or
 * console line rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Mitavan.Lib.Images
{
    /// <summary>
    /// Immutable progress payload: the file just handled, how many files are done and the total.
    /// </summary>
    public class ProgressEventArgs : EventArgs
    {
        private readonly int nProgress = 0;
        private readonly int nMaximum = 0;
        private readonly string nFilename = "";

        public ProgressEventArgs(string nFilename, int nProgress, int nMaximum)
        {
            this.nProgress = nProgress;
            this.nFilename = nFilename;
            this.nMaximum = nMaximum;
        }

        public string Filename => nFilename;
        public int Progress => nProgress;
        public int Maximum => nMaximum;
    }

    public class ImageCrypto
    {
        public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);
        /// <summary>
        /// EncryptFolder raises this from worker threads, so handlers that touch controls must
        /// marshal to the UI thread. The other folder methods raise it on the caller's thread.
        /// </summary>
        public event ProgressEventHandler Progress;
        protected virtual void OnProgress(ProgressEventArgs e)
        {
            Progress?.Invoke(this, e);
        }

        public void EncryptFolder(string source_path, string destination_path)
        {
            // Only the top folder is scanned, and JPEG files come first in the list, followed by
            // PNG files.
            var jpgs = Directory.GetFiles(source_path, "*.jpg");
            var pngs = Directory.GetFiles(source_path, "*.png");

            var all = new string[jpgs.Length + pngs.Length];
            jpgs.CopyTo(all, 0);
            pngs.CopyTo(all, jpgs.Length);

            int max = all.Length;
            // Leaves one core free: 8 processors give 7 workers, while 1 or 2 give a single
            // worker.
            int cores = Math.Max(1, Environment.ProcessorCount - 1);

            var errors = new ConcurrentBag<string>();
            int done = 0;

            Parallel.ForEach(all,
                new ParallelOptions { MaxDegreeOfParallelism = cores },
                path =>
                {
                    string filename = Path.GetFileName(path);
                    // The source extension is replaced, so a.jpg and a.png both map to the same
                    // a.mat in the destination.
                    string outPath = Path.ChangeExtension(destination_path + @"\" + filename, ".mat");

                    try
                    {
                        Encrypt(path, outPath);
                    }
                    catch (Exception ex)
                    {
                        errors.Add($"{path} — {ex.Message}");
                    }
                    finally
                    {
                        // Counted in finally so failed files advance progress too. Interlocked
                        // gives each file a distinct count from 1 to max, although the events can
                        // arrive out of order.
                        int p = Interlocked.Increment(ref done);

                        OnProgress(new ProgressEventArgs(filename, p, max));
                    }
                });

            // Printed only after Parallel.ForEach returns, when all workers have finished.
            foreach (var err in errors)
                System.Console.WriteLine("FAILED: " + err);
        }

        public void DecryptFolder(string source_path, string destination_path)
        {
            var files = Directory.GetFiles(source_path, "*.mat");
            string[] source_filenames = new string[files.Length];
            files.CopyTo(source_filenames, 0);
            int progress = 0;
            int max = source_filenames.Length;

            // Runs one file at a time. Decrypt catches its own errors, so one bad file stops
            // neither the loop nor the progress count.
            foreach (var file in source_filenames)
            {
                string filename = Path.GetFileName(file);
                // The decrypted bytes are written unchanged under a .png name, whatever format
                // they hold.
                string destination_filepath = Path.ChangeExtension(destination_path + @"\" + filename, ".png");

                Decrypt(file, destination_filepath);

                progress += 1;

                OnProgress(new ProgressEventArgs(filename, progress, max));
            }
        }


        public void SwatchCropAndResizeFolder(string source_path, string destination_path)
        {
            // The query is lazy, so Count() walks the directory once and the foreach walks it
            // again. Extensions are compared in lower case.
            var files = Directory.EnumerateFiles(source_path, "*.*", SearchOption.TopDirectoryOnly)
                                 .Where(f => { var ext = Path.GetExtension(f).ToLowerInvariant();return ext == ".png" || ext == ".jpg" || ext == ".jpeg"; });
            int progress = 0;
            int max = files.Count();

            foreach (var file in files)
            {
                string fileName = Path.GetFileNameWithoutExtension(file);
                // Saved by native GDI+, which knows only the platform separator.
                string destination_filepath = Path.Combine(destination_path, fileName + ".png");
                try
                {
                    // Existing swatches are skipped but still counted, so a rerun picks up where
                    // an earlier one stopped.
                    if (File.Exists(destination_filepath) == false)
                    {
                        Image img = Image.FromFile(file);
                        // Tag carries the path so that CreateSwatchThumbnail can name the file in
                        // its error message.
                        img.Tag = file;
                        Image img_swatch = CreateSwatchThumbnail(img, 256, 256, true);

                        img_swatch.Save(destination_filepath, ImageFormat.Png);

                        img_swatch.Dispose();
                        img.Dispose();
                    }
                }
                catch (Exception ex)
                {
                    // A failing file shows a message box, and the loop moves on to the next file.
                    MessageBox.Show($"{fileName} - {ex.Message}");
                }

                progress += 1;

                OnProgress(new ProgressEventArgs(fileName, progress, max));
            }
        }
        /// <summary>
        /// Unlike the crop variant, this rebuilds and overwrites every swatch and scales the whole
        /// image.
        /// </summary>
        public void SwatchResizeFolder(string source_path, string destination_path)
        {
            var files = Directory.EnumerateFiles(source_path, "*.*", SearchOption.TopDirectoryOnly)
                                 .Where(f => { var ext = Path.GetExtension(f).ToLowerInvariant(); return ext == ".png" || ext == ".jpg" || ext == ".jpeg"; });
            int progress = 0;
            int max = files.Count();

            foreach (var file in files)
            {
                string fileName = Path.GetFileNameWithoutExtension(file);
                // Saved by native GDI+, which knows only the platform separator.
                string destination_filepath = Path.Combine(destination_path, fileName + ".png");
                try
                {
                    Image img = Image.FromFile(file);
                    img.Tag = file;
                    Image img_swatch = CreateSwatchThumbnail(img, 256, 256, false);
  
                        img_swatch.Save(destination_filepath, ImageFormat.Png);
                    
                    img_swatch.Dispose();
                    img.Dispose();
                }
                catch (Exception ex)
                {
                    MessageBox.Show($"{fileName} - {ex.Message}");
                }

                progress += 1;

                OnProgress(new ProgressEventArgs(fileName, progress, max));
            }
        }

        /// <summary>
        /// Crop mode keeps the top-left region at full scale, while scale mode fits the whole image
        /// inside the box. The result's format follows the input's.
        /// </summary>
        public Image CreateSwatchThumbnail(Image img, int targetWidth, int targetHeight, bool CropMe)
        {
            //https://stackoverflow.com/questions/11826243/quality-of-the-image-decreases-with-resize
            try
            {
                MemoryStream outStream = null;
                Graphics g = null;

                if (CropMe == true)
                {
                    // Crop size is clamped to the image: a 1000×600 image in a 256×256 box keeps
                    // its top-left 256×256, while a 200×100 image is kept whole.
                    if (img.Height < targetHeight) targetHeight = img.Height;
                    if (img.Width < targetWidth) targetWidth = img.Width;

                }
                else
                {
                    // Width is never enlarged past the image's own width, and height follows the
                    // aspect ratio using integer division.
                    if (img.Width <= targetWidth)
                    {
                        targetWidth = img.Width;
                    }

                    // Example: 1000×500 gives width 256 and height 500*256/1000 = 128, so 256×128.
                    // For 500×1000 the height 512 exceeds 256, so width becomes 500*256/1000 = 128
                    // and the result is 128×256.
                    var newHeight = ((img.Height * targetWidth) / img.Width);
                    if (newHeight > targetHeight)
                    {
                        // Resize with height instead
                        targetWidth = (img.Width * targetHeight) / img.Height;
                    }
                    else
                    {
                        targetHeight = newHeight;
                    }
                }


                // 24-bit RGB has no alpha channel, so transparency in the source is not kept.
                Bitmap outBitmap = new Bitmap(targetWidth, targetHeight, PixelFormat.Format24bppRgb);
                outBitmap.SetResolution(72f, 72f);

                g = Graphics.FromImage(outBitmap);
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;

                if (CropMe == true)
                {
                    // Source and destination rectangles are the same size, so pixels are copied
                    // 1:1 without scaling.
                    g.DrawImage(img,
                     new Rectangle(0, 0, targetWidth, targetHeight), // destination rectangle
                     0,                   // source x (start at left)
                     0,                  // source y (start at top)
                     targetWidth,   // source width
                     targetHeight,  // source height
                     GraphicsUnit.Pixel); // unit of source measurement 
                }
                else
                {
                    g.DrawImage(img, new Rectangle(0, 0, targetWidth, targetHeight));
                }
                
                outStream = new MemoryStream();
                // Encoded in the source's own format, for example JPEG for a .jpg; the folder
                // methods re-encode to PNG when they save.
                outBitmap.Save(outStream, img.RawFormat);

                // The input image is disposed here, so callers must not use it after a successful
                // call.
                img.Dispose();
                outBitmap.Dispose();
                g.Dispose();

                return Image.FromStream(outStream);


            }
            catch (Exception ex)
            {
                // Tag holds the path set by the folder methods; after the message box the input
                // image itself is returned.
                MessageBox.Show($"{img.Tag.ToString()} - {ex.ToString()}");
            }
            return img;
        }

        /// <summary>
        /// Re-encodes using the encoder for the image's own format and the given quality (0 to 100,
        /// used mainly by JPEG). On failure it shows the error and returns null.
        /// </summary>
        public Image MaterialQuality(Image img, long percent_quality)
        {
            try
            {
                ImageCodecInfo ice = GetEncoder(img.RawFormat);
                Encoder enc = Encoder.Quality;
                EncoderParameters ps = new EncoderParameters(1);
                ps.Param[0] = new EncoderParameter(enc, percent_quality);

                MemoryStream outStream = new MemoryStream();

                img.Save(outStream, ice, ps);

                return Image.FromStream(outStream);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }

            return null;
        }

        /// <summary>
        /// Linear search of the installed GDI+ encoders by format GUID; returns null when none
        /// matches.
        /// </summary>
        private ImageCodecInfo GetEncoder(ImageFormat format)
        {
            foreach (var codec in ImageCodecInfo.GetImageEncoders())
            {
                if (codec.FormatID == format.Guid)
                    return codec;
            }
            return null;
        }




        /// <summary>
        /// Compresses with gzip first and then encrypts with AES; Decrypt undoes both in reverse
        /// order. Failures show a message box instead of throwing and may leave no output file.
        /// </summary>
        public void Encrypt(string raw_path, string encrypted_path)
        {
            try
            {
                byte[] compressed = Compress(File.ReadAllBytes(raw_path));
                byte[] encrypted = EncryptBytes(compressed);
                File.WriteAllBytes(encrypted_path, encrypted);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }
        /// <summary>
        /// Unlike the two-path overload, this has no catch, so a missing file, wrong key or bad
        /// data throws to the caller. CMYK images come back as 32-bit ARGB.
        /// </summary>
        public Image Decrypt(string image_path)
        {
            byte[] unencrypted = DecryptBytes(File.ReadAllBytes(image_path));
            byte[] uncompressed = Decompress(unencrypted);
            return ToImage(uncompressed);
        }
        /// <summary>
        /// Writes the decompressed bytes exactly as they are, with no image decoding or CMYK
        /// conversion.
        /// </summary>
        public void Decrypt(string encrypted_path, string image_path)
        {
            try
            {
                byte[] unencrypted = DecryptBytes(File.ReadAllBytes(encrypted_path));
                byte[] uncompressed = Decompress(unencrypted);
                File.WriteAllBytes(image_path, uncompressed);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }
        }

        private static byte[] EncryptBytes(byte[] inputBytes)
        {
            var AES = new RijndaelManaged();
            AES.Mode = CipherMode.CBC;

            byte[] encryptedBytes = null;
            // Salt and phrase are rebuilt on every call, so EncryptBytes and DecryptBytes always
            // derive the same key and IV.
            var saltBytes = System.Text.Encoding.ASCII.GetBytes(GetSalt());

            var key = new PasswordDeriveBytes(GetPhrase(), saltBytes, "SHA1", 2);

            // Order matters: the first 32 bytes drawn become the 256-bit key and the next 16
            // become the IV, and DecryptBytes must draw them in the same order.
            var encryptor = AES.CreateEncryptor(key.GetBytes(256 / 8), key.GetBytes(128 / 8));
            MemoryStream ms = new MemoryStream();
            CryptoStream cs = new CryptoStream(ms, encryptor, CryptoStreamMode.Write);
            cs.Write(inputBytes, 0, inputBytes.Length);
            // Writes the final padded block. Output is rounded up to the next 16-byte multiple, so
            // both 100 and 96 input bytes give 112.
            cs.FlushFinalBlock();

            encryptedBytes = ms.ToArray();
            ms.Close();
            cs.Close();

            return encryptedBytes;
        }

        /// <summary>
        /// Keeps only the characters at even positions (0, 2, 4, ...) of the literal.
        /// </summary>
        private static string GetPhrase()
        {
            return new string("<PASSPHRASE_PLACEHOLDER>".Where((ch, index) => index % 2 == 0).ToArray());
        }
        private static string GetSalt()
        {
            return new string("<SALT_PLACEHOLDER>".Where((ch, index) => index % 2 == 0).ToArray());
        }

        private static byte[] DecryptBytes(byte[] encryptedBytes)
        {
            var AES = new RijndaelManaged();
            AES.Mode = CipherMode.CBC;

            var saltBytes = System.Text.Encoding.ASCII.GetBytes(GetSalt());

            var key = new PasswordDeriveBytes(GetPhrase(), saltBytes, "SHA1", 2);

            ICryptoTransform decryptor = AES.CreateDecryptor(key.GetBytes(256 / 8), key.GetBytes(128 / 8));

            MemoryStream ms = new MemoryStream(encryptedBytes);
            CryptoStream cs = new CryptoStream(ms, decryptor, CryptoStreamMode.Read);
            // Padding only adds bytes, so the plaintext fits in a buffer the size of the
            // ciphertext. The loop fills it and Array.Resize trims it to the bytes read, for
            // example 112 in and 100 out.
            byte[] decryptedBytes = new byte[encryptedBytes.Length];
            int total = 0, read;
            while ((read = cs.Read(decryptedBytes, total, decryptedBytes.Length - total)) > 0)
                total += read;
            Array.Resize(ref decryptedBytes, total);
            ms.Close();
            cs.Close();

            return decryptedBytes;
        }

        private static byte[] ToByteArray(Image imageIn)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                imageIn.Save(ms, imageIn.RawFormat);
                return ms.ToArray();
            }

        }

        private static Image ToImage(byte[] byteArrayIn)
        {
            // The image reads from its stream for as long as it lives, so the stream stays open.
            Image image = Image.FromStream(new MemoryStream(byteArrayIn));

            // CMYK and YCCK images are redrawn onto a new 32-bit ARGB bitmap of the same size, and
            // that bitmap is returned instead.
            if (IsCmyk(image))
            {
                Image img2 = new Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb);
                using (Graphics graph = Graphics.FromImage(img2))
                {
                    graph.DrawImage(image, new Rectangle(0, 0, img2.Width, img2.Height));
                }
                return img2;
            }
            else
            {
                return image;
            }

        }

        private static byte[] Compress(byte[] raw)
        {
            using (MemoryStream memory = new MemoryStream())
            {
                // leaveOpen keeps memory usable after the gzip stream closes. Closing it is what
                // writes the gzip footer, so ToArray must come after the inner using.
                using (GZipStream gzip = new GZipStream(memory, CompressionMode.Compress, true))
                {
                    gzip.Write(raw, 0, raw.Length);
                }
                return memory.ToArray();
            }
        }
        private static byte[] Decompress(byte[] gzip)
        {
            // Create a GZIP stream with decompression mode.
            // ... Then create a buffer and write into while reading from the GZIP stream.
            using (GZipStream stream = new GZipStream(new MemoryStream(gzip),CompressionMode.Decompress))
            {
                // The output size is unknown in advance, so it reads 4 KB chunks until Read
                // returns 0.
                const int size = 4096;
                byte[] buffer = new byte[size];
                using (MemoryStream memory = new MemoryStream())
                {
                    int count = 0;
                    do
                    {
                        count = stream.Read(buffer, 0, size);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                        }
                    }
                    while (count > 0);
                    return memory.ToArray();
                }
            }
        }

        private static bool IsCmyk(Image image)
        {
            // Returns true for images flagged with a CMYK or YCCK color space, or whose raw
            // PixelFormat value is 8207.
            var imageFlags = (ImageFlags)image.Flags;

            if (imageFlags.HasFlag(ImageFlags.ColorSpaceCmyk) || imageFlags.HasFlag(ImageFlags.ColorSpaceYcck))
            {
                return true;
            }

            return (int)image.PixelFormat == 8207;
        }
    }
}
