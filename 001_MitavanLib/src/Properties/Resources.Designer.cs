namespace Mitavan.Lib.Properties
{
    using System.Drawing;
    using System.Globalization;
    using System.Resources;

    /// <summary>The library's images (Properties/Resources.resx).</summary>
    internal static class Resources
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new ResourceManager("Mitavan.Lib.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static CultureInfo Culture { get; set; }

        internal static Bitmap bell => (Bitmap)ResourceManager.GetObject("bell", Culture);

        internal static Bitmap nouser => (Bitmap)ResourceManager.GetObject("nouser", Culture);
    }
}
