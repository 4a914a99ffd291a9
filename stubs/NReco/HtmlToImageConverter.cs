// Stand-in for the HTML-to-image converter (NReco.ImageGenerator), as far as 001_DP2010 calls it.
// The real one runs an external browser engine (wkhtmltoimage at ToolPath) to render the page;
// none can run here, so this plain stand-in draws a blank page that names the address it was
// asked to render, in the image format asked for.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace NReco.ImageGenerator
{
    /// <summary>The licence owner and key the caller passes: stored as given, checked by nothing here.</summary>
    public static class License
    {
        internal static string Owner { get; private set; }
        internal static string Key { get; private set; }

        public static void SetLicenseKey(string owner, string key)
        {
            Owner = owner;
            Key = key;
        }
    }

    public class HtmlToImageConverter
    {
        /// <summary>Extra arguments for the render tool; kept, as no tool runs here.</summary>
        public string CustomArgs { get; set; }
        /// <summary>Folder of the render tool; kept, as no tool runs here.</summary>
        public string ToolPath { get; set; }
        public int Width { get; set; } = 1024;
        public int Height { get; set; } = 768;

        /// <summary>Returns the bytes of an image of the page at htmlFilePath (a file or URL) in the given format (jpg, png, bmp, gif).</summary>
        public byte[] GenerateImageFromFile(string htmlFilePath, string format)
        {
            using (var bitmap = new Bitmap(Width, Height))
            using (var graphics = Graphics.FromImage(bitmap))
            using (var font = new Font(FontFamily.GenericSansSerif, 12f))
            using (var stream = new MemoryStream())
            {
                graphics.Clear(Color.White);
                graphics.DrawString(htmlFilePath, font, Brushes.Black, new RectangleF(10, 10, Width - 20, Height - 20));
                bitmap.Save(stream, ImageFormatOf(format));
                return stream.ToArray();
            }
        }

        static ImageFormat ImageFormatOf(string format)
        {
            switch ((format ?? "").ToLowerInvariant())
            {
                case "png": return ImageFormat.Png;
                case "bmp": return ImageFormat.Bmp;
                case "gif": return ImageFormat.Gif;
                case "jpg":
                case "jpeg": return ImageFormat.Jpeg;
                default: throw new ArgumentException("Unknown image format " + format);
            }
        }
    }
}
