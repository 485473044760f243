using System;
using System.Drawing;
using System.IO;

namespace LanviRo
{
    /// <summary>
    /// Image, folder and size helpers that LanviRo's forms, the exam export and examdata's
    /// StaticValues call by the name LanviRo.clsUtils.
    /// </summary>
    public class clsUtils
    {
        /// <summary>Decodes a base64 string of an image file's bytes into an image.</summary>
        public static Image ImageFromBase64Str(string base64)
        {
            // The stream stays open: an image read from a stream needs it for its lifetime.
            return Image.FromStream(new MemoryStream(Convert.FromBase64String(base64)));
        }

        /// <summary>
        /// Shrinks the image to fit the size, keeping its aspect ratio; an image that already fits
        /// is returned as it is.
        /// </summary>
        public static Image scaleImageDownWtAspectRatio(Image img, Size size)
        {
            if (img == null || size.Width <= 0 || size.Height <= 0)
                return img;
            double ratio = Math.Min((double)size.Width / img.Width, (double)size.Height / img.Height);
            if (ratio >= 1)
                return img;
            return new Bitmap(img, Math.Max(1, (int)(img.Width * ratio)), Math.Max(1, (int)(img.Height * ratio)));
        }

        /// <summary>Copies every file and sub-folder of source into target, overwriting files.</summary>
        public static void CopyFilesRecursively(DirectoryInfo source, DirectoryInfo target)
        {
            foreach (DirectoryInfo dir in source.GetDirectories())
                CopyFilesRecursively(dir, target.CreateSubdirectory(dir.Name));
            foreach (FileInfo file in source.GetFiles())
                file.CopyTo(Path.Combine(target.FullName, file.Name), true);
        }

        /// <summary>Megabytes to bytes (1 MB = 1024 * 1024 bytes).</summary>
        public static long ConvertMBtoBytes(long mb)
        {
            return mb * 1024 * 1024;
        }

        /// <summary>Bytes to whole megabytes (1 MB = 1024 * 1024 bytes).</summary>
        public static long ConvertBytestoMB(long bytes)
        {
            return bytes / (1024 * 1024);
        }
    }
}
