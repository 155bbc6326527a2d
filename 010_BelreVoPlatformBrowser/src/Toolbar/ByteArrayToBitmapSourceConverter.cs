/*
 * Decodes encoded image bytes into a WPF bitmap. If the IDPIChecker reports that the bitmap's DPI
 * differs from DPIConstant.CorrectDPI, it rebuilds the bitmap at that DPI from the same pixels.
 * Only the DPI metadata changes, so the pixel dimensions stay the same while the size WPF lays out
 * follows from the new DPI.
 */
using System.IO;
using System.Windows.Media.Imaging;

namespace BelreVo.Platform.Browser.Toolbar
{
    public class ByteArrayToBitmapSourceConverter
    {
        private readonly byte[] image;
        private readonly IDPIChecker dpiChecker;
        /// <summary>
        /// Bgra32 uses 4 bytes per pixel, so a 20-pixel-wide image has an 80-byte stride, and a
        /// 20x10 image needs an 800-byte buffer.
        /// </summary>
        private static readonly int BytesPerPixel = 4;

        public ByteArrayToBitmapSourceConverter(byte[] image, IDPIChecker dpiChecker)
        {
            this.image = image;
            this.dpiChecker = dpiChecker;
        }

        public BitmapSource ConvertToBitmapSource()
        {
            var convertedBitmap = ConvertBinaryToBitmapImage();
            if (dpiChecker.IsCorrectDPI(convertedBitmap))
            {
                return convertedBitmap;
            }
            return ConvertBitmapToCorrectDPI(convertedBitmap);
        }

        private BitmapImage ConvertBinaryToBitmapImage()
        {
            var bitmapImage = new BitmapImage();
            bitmapImage.BeginInit();
            // The decoder infers the image format from the bytes in the stream.
            bitmapImage.StreamSource = new MemoryStream(image);
            bitmapImage.EndInit();
            return bitmapImage;
        }

        private BitmapSource ConvertBitmapToCorrectDPI(BitmapImage bitmapImage)
        {
            // Pixel dimensions are used rather than device-independent size, so the pixel count is
            // kept exactly.
            int width = bitmapImage.PixelWidth;
            int height = bitmapImage.PixelHeight;
            int stride = width * BytesPerPixel;

            byte[] pixelData = new byte[stride * height];
            // The bitmap is first converted to Bgra32 so the buffer and stride match its pixels.
            new FormatConvertedBitmap(bitmapImage, System.Windows.Media.PixelFormats.Bgra32, null, 0)
                .CopyPixels(pixelData, stride, 0);

            return BitmapSource.Create(width, height, DPIConstant.CorrectDPI, DPIConstant.CorrectDPI, 
                System.Windows.Media.PixelFormats.Bgra32, null, pixelData, stride);
        }
    }
}
