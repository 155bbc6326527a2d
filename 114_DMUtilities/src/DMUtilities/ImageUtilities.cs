using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Runtime.CompilerServices;
using System.IO;
using System.Text;
using System.Windows.Media.Imaging;
using EvtaTra.Utilities;
using System.Security.Cryptography;
using File = System.IO.File;

namespace DMUtilities
{
    public class ImageUtilities
    {
        /// <summary>
        /// Returns null when the data cannot be decoded; the error is logged.
        /// </summary>
        public static BitmapImage RenderDataAsBitmapImage(byte[] data)
        {
            try
            {
                var bitmapImage = new BitmapImage();
                using (var stream = new MemoryStream(data))
                {
                    stream.Position = 0;

                    bitmapImage.BeginInit();
                    bitmapImage.CreateOptions = BitmapCreateOptions.PreservePixelFormat;
                    // OnLoad reads the whole stream during EndInit, which is what allows the
                    // stream to be disposed right after.
                    bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                    bitmapImage.UriSource = null; // Do not let image expire if local file is deleted
                    bitmapImage.StreamSource = stream;
                    bitmapImage.EndInit();
                }
                // Freezing makes the image usable from threads other than the one that created it.
                bitmapImage.Freeze();
                return bitmapImage;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
                return null;
            }
        }
        /// <summary>
        /// Checks if an image is valid by first loading the image into memory.
        /// </summary>
        /// <param name="filename">The file to check</param>
        public static bool IsImageValid(string filename)
        {
            try
            {
                // Image.FromFile keeps the file locked until disposal, so the image is disposed
                // after validation.
                using (var fromFile = Image.FromFile(filename))
                {
                    return IsImageValid(fromFile, filename);
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Each byte becomes two lowercase hex digits; a 16-byte hash gives a 32-character string.
        /// </summary>
        static string GetHash(byte[] inputBytes, HashAlgorithm hashAlgorithm)
        {
            var hashBytes = hashAlgorithm.ComputeHash(inputBytes);

            var sb = new StringBuilder();
            foreach (var b in hashBytes)
            {
                sb.Append(b.ToString("x2"));
            }
            return sb.ToString();
        }

        /// <summary>
        /// Loads a binary file into a byte array
        /// </summary>
        /// <param name="filename">A fully qualified filename</param>
        /// <returns>A binary array composed of the file's content</returns>
        static byte[] LoadBytesFromFile(string filename)
        {
            byte[] bytes;

            // The length is read before opening the stream; casting to int limits this to files
            // under 2 GB.
            var length = new FileInfo(filename).Length;
            using (var stream = new FileStream(filename, FileMode.Open, FileAccess.Read))
            {
                bytes = new byte[length];
                // The count returned by Read is not checked, so a short read leaves trailing zero
                // bytes.
                stream.Read(bytes, 0, (int)length);
            }

            return bytes;
        }

        /// <summary>
        /// Attempt to render the image to a 20x20 bitmap pixel by pixel.  This
        /// will unmask bad data in certain images that cannot be easily detected
        /// within the image header.
        /// </summary>
        /// <param name="imageToValidate">The image to validate</param>
        /// <param name="filePath">[optional] The file path of the image</param>
        [DebuggerStepThrough]
        public static bool IsImageValid(Image imageToValidate, string filePath = "")
        {
            // A full draw forces every pixel to be decoded; any failure during it means the image
            // is rejected.
            try
            {
                using (var bmp = new Bitmap(20, 20))
                {
                    using (var graphics = Graphics.FromImage(bmp))
                    {
                        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                        graphics.DrawImage(imageToValidate, 0, 0, 20, 20);
                    }
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        [DebuggerStepThrough]
        static Image LoadImageFromStream(Stream stream)
        {
            try
            {
                // Each fallback reuses the same stream at whatever position the previous attempt
                // left it.
                return Image.FromStream(stream);
            }
            catch
            {
                // ignored
            }

            try
            {
                return new Metafile(stream);
            }
            catch
            {
                // ignored
            }

            try
            {
                return new Bitmap(stream);
            }
            catch
            {
                // ignored
            }
            // Null means none of the three loaders could read the stream.
            return null;
        }
    }
}
