/*
 * A WPF Image with VB-style members that can load a picture from the clipboard. It reads the
 * clipboard's DIB data, puts a bitmap file header built from the DIB's info header in front of it,
 * and decodes the result with BitmapFrame. Picture and AutoSize are stored values that this class
 * doesn't read.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;
    using EvtaTra.Utilities.ExtensionMethods;

    public class CompatibleImage : Image
    {
        public CompatibleImage()
        {
        }

        public object Picture { get; set; }

        public bool AutoSize { get; set; }

        public bool Visible
        {
            get { return this.Visibility == Visibility.Visible; }
            set { this.Visibility = value ? Visibility.Visible : Visibility.Hidden; }
        }

        /// <summary>
        /// Leaves the current image unchanged when the clipboard holds no usable DIB data.
        /// </summary>
        public void SetImageFromClipboard()
        {
            ImageSource image = ImageFromClipboardDib();
            if (image != null)
            {
                this.Source = image;
                this.UpdateLayout();
            }
        }

        public void Clear()
        {
            this.Source = null;
        }

        private ImageSource ImageFromClipboardDib()
        {
            // The as-cast yields null when the data is missing or isn't a MemoryStream, and the
            // method then returns null.
            using (MemoryStream dibStream = Clipboard.GetData("DeviceIndependentBitmap") as MemoryStream)
            {
                if (dibStream != null)
                {
                    byte[] dibBuffer = new byte[dibStream.Length];
                    dibStream.Read(dibBuffer, 0, dibBuffer.Length);

                    // The DIB data starts with its info header, so the header is read from the
                    // start of the buffer.
                    BITMAPINFOHEADER infoHeader = TypeExtensions.FromByteArray<BITMAPINFOHEADER>(dibBuffer);

                    int fileHeaderSize = Marshal.SizeOf(typeof(BITMAPFILEHEADER));
                    int infoHeaderSize = infoHeader.biSize;
                    int fileSize = fileHeaderSize + infoHeader.biSize + infoHeader.biSizeImage;

                    // bfOffBits points past both headers and a color table of biClrUsed four-byte
                    // entries. Example: a 14-byte file header, a 40-byte info header and 0 colors
                    // give an offset of 54.
                    BITMAPFILEHEADER fileHeader = new BITMAPFILEHEADER
                    {
                        bfType = BITMAPFILEHEADER.BM,
                        bfSize = fileSize,
                        bfReserved1 = 0,
                        bfReserved2 = 0,
                        bfOffBits = fileHeaderSize + infoHeaderSize + infoHeader.biClrUsed * 4
                    };

                    byte[] fileHeaderBytes = TypeExtensions.ToByteArray<BITMAPFILEHEADER>(fileHeader);

                    using (MemoryStream bitmapStream = new MemoryStream())
                    {
                        // Only fileHeaderSize bytes are written, so the 14-byte packed header sits
                        // directly before the unchanged DIB bytes.
                        bitmapStream.Write(fileHeaderBytes, 0, fileHeaderSize);
                        bitmapStream.Write(dibBuffer, 0, dibBuffer.Length);
                        bitmapStream.Seek(0, SeekOrigin.Begin);

                        // OnLoad decodes the whole image now, so the frame stays usable after the
                        // using block disposes the stream.
                        return BitmapFrame.Create(bitmapStream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                    }
                }

                return null;
            }
        }

        /// <summary>
        /// Pack = 2 keeps the struct at 14 bytes, with no padding after the leading short field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 2)]
        private struct BITMAPFILEHEADER
        {
            public static readonly short BM = 19778;

            public short bfType;
            public int bfSize;
            public short bfReserved1;
            public short bfReserved2;
            public int bfOffBits;
        }

        private struct BITMAPINFOHEADER
        {
            public int biSize;
            public int biWidth;
            public int biHeight;
            public short biPlanes;
            public short biBitCount;
            public int biCompression;
            public int biSizeImage;
            public int biXPelsPerMeter;
            public int biYPelsPerMeter;
            public int biClrUsed;
            public int biClrImportant;
        }
    }
}
