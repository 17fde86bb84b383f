using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;

namespace Mitavan.Lib.Images
{
    public static class ImageUtil
    {
        /// <summary>
        /// PNG keeps the transparency of icons and placeholder photos.
        /// </summary>
        public static string BitmapToBase64(Bitmap bitmap)
        {
            return Convert.ToBase64String(Utilities.ImageToByteArray(bitmap));
        }

        /// <summary>
        /// JPEG, as the HTML embeds it under data:image/jpg.
        /// </summary>
        public static string ImageToBase64(Image image)
        {
            using (var stream = new MemoryStream())
            using (var bitmap = new Bitmap(image))
            {
                bitmap.Save(stream, ImageFormat.Jpeg);
                return Convert.ToBase64String(stream.ToArray());
            }
        }

        /// <summary>
        /// Empty text gives null. The image is copied, so it does not depend on the stream.
        /// </summary>
        public static Image Base64ToImage(string base64)
        {
            if (string.IsNullOrEmpty(base64))
            {
                return null;
            }
            using (var stream = new MemoryStream(Convert.FromBase64String(base64)))
            using (Image image = Image.FromStream(stream))
            {
                return new Bitmap(image);
            }
        }

        /// <summary>
        /// The largest centred circle of the image; the corners become transparent.
        /// </summary>
        public static Image CreateCircularImageCutout(Image image)
        {
            if (image == null)
            {
                return null;
            }
            int size = Math.Min(image.Width, image.Height);
            var result = new Bitmap(size, size, PixelFormat.Format32bppArgb);
            using (Graphics g = Graphics.FromImage(result))
            using (var path = new GraphicsPath())
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                path.AddEllipse(0, 0, size, size);
                g.SetClip(path);
                g.DrawImage(image, (size - image.Width) / 2, (size - image.Height) / 2, image.Width, image.Height);
            }
            return result;
        }

        /// <summary>
        /// Every pixel takes the colour and keeps its own alpha, for monochrome icons.
        /// </summary>
        public static Bitmap RecolorIcon(Bitmap icon, Color color)
        {
            var result = new Bitmap(icon.Width, icon.Height, PixelFormat.Format32bppArgb);
            for (int x = 0; x < icon.Width; x++)
            {
                for (int y = 0; y < icon.Height; y++)
                {
                    result.SetPixel(x, y, Color.FromArgb(icon.GetPixel(x, y).A, color));
                }
            }
            return result;
        }
    }
}
