/*
 * Allocates a 24-bit top-down GDI device-independent bitmap sized for a given DPI and owns its
 * handle through SafeHandle, so the bitmap is deleted when the object is disposed or finalized.
 * Width, Height and DPI keep the caller's values, while the pixel buffer is ScaledWidth ×
 * ScaledHeight. The buffer size is reported to the garbage collector on creation and withdrawn in
 * ReleaseHandle. CreateBitmapSource turns the filled bitmap into a frozen WPF image.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows;
using System.Runtime.ConstrainedExecution;
using System.Windows.Media.Imaging;
using System.Windows.Interop;

namespace BelreVo.Platform.WelleDor.Interop
{
    /// <summary>
    /// SafeHBitmap maintains a bitmap allocation together with its HDC. Returns a WPF BitmapSource from the underlying memory bits.
    /// </summary>
    public class SafeHBitmap : SafeHandle
    {
        [DllImport("gdi32.dll", SetLastError = true)]
        static extern IntPtr CreateDIBSection(IntPtr hdc, [In] ref BITMAPINFO pbmi, uint pila, out IntPtr ppvBits, IntPtr hSection, uint dwOffset);

        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject([In] IntPtr hObject);

        private const uint DIB_RGB_COLORS = 0;

        public int Width { get; private set; }

        public int Height { get; private set; }

        public int DPI { get; private set; }

        public int ScaledWidth { get; private set; }

        public int ScaledHeight { get; private set; }

        /// <summary>
        /// A row is bpp/8 bytes per pixel times width, rounded up to a multiple of 4 by adding 3
        /// and clearing the low two bits. Width 10 at 24 bpp gives 30 bytes, padded to 32.
        /// </summary>
        private static uint GetStride(int width, int bpp)
        {
            if (width < 0) throw new ArgumentOutOfRangeException("width");

            // scanline rounded up to nearest DWORD
            return (uint)(((int)((uint)bpp / 8) * width + 0x3) & ~0x3);
        }

        /// <summary>
        /// Total buffer bytes are stride times height, so 10 × 5 at 24 bpp is 32 × 5 = 160; this
        /// sets the GC memory-pressure amount.
        /// </summary>
        internal static uint GetSize(int bpp, int width, int height)
        {
            if (width < 0) throw new ArgumentOutOfRangeException("width");
            if (height < 0) throw new ArgumentOutOfRangeException("height");

            return GetStride(width, bpp) * (uint)height;
        }

        public SafeHBitmap(int width, int height, int dpi)
            : base(IntPtr.Zero, true)
        {
            if (width < 0) throw new ArgumentOutOfRangeException("width");
            if (height < 0) throw new ArgumentOutOfRangeException("height");

            this.Width = width;
            this.Height = height;
            this.DPI = dpi;
            // Scaling multiplies before dividing and then truncates: 200 × 144 / 96 = 300, 101 ×
            // 120 / 96 = 126, and dpi 96 leaves the size unchanged.
            this.ScaledWidth = width * dpi / 96;
            this.ScaledHeight = height * dpi / 96;
            BITMAPINFO bitmapInfo = new BITMAPINFO(this.ScaledWidth, this.ScaledHeight, 24 /*bpp*/);

            // Tell GC about the amount of memory being consumed by this bitmap
            System.GC.AddMemoryPressure(GetSize(24, this.ScaledWidth, this.ScaledHeight));

            this.SetHandle(CreateDIBSection(IntPtr.Zero, ref bitmapInfo, DIB_RGB_COLORS, out IntPtr bits, IntPtr.Zero, 0));

            // Win32Exception() reads the last Win32 error, which the SetLastError setting on the
            // import preserves.
            if (this.IsInvalid) throw new Win32Exception();
        }

        /// <summary>
        /// Builds a WPF image from the scaled rectangle at the origin with no palette. Freeze makes
        /// it immutable so it can be used from other threads.
        /// </summary>
        public BitmapSource CreateBitmapSource()
        {
            BitmapSource bitmapSource = Imaging.CreateBitmapSourceFromHBitmap(this.handle, IntPtr.Zero, new Int32Rect(0, 0, this.ScaledWidth, this.ScaledHeight), BitmapSizeOptions.FromEmptyOptions());
            bitmapSource.Freeze();
            return bitmapSource;
        }

        /// <summary>
        /// Releases the underlying HBITMAP.
        /// </summary>
        [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
        protected override bool ReleaseHandle()
        {
            // Withdraws exactly the pressure the constructor added; ScaledWidth and ScaledHeight
            // are set only there, so the amounts match.
            System.GC.RemoveMemoryPressure(GetSize(24, this.ScaledWidth, this.ScaledHeight));
            var hbitmapToDelete = this.handle;
            // The stored handle is zeroed before deleting, so IsInvalid reports true afterwards
            // even if DeleteObject fails.
            this.SetHandle(IntPtr.Zero);
            return DeleteObject(hbitmapToDelete);
        }

        /// <summary>
        /// Zero is the only invalid value, and SafeHandle skips ReleaseHandle for an invalid
        /// handle.
        /// </summary>
        public override bool IsInvalid
        {
            get
            {
                return this.handle == IntPtr.Zero;
            }
        }

        /// <summary>
        /// BITMAPINFOHEADER from WinGDI.h
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 0x2)]
        private struct BITMAPINFO
        {
            public int biSize;
            public int biWidth;
            public int biHeight;
            public short biPlanes;
            public short biBitCount;      // bits per pixel.
            public int biCompression;     // BI_RGB = 0
            public int biSizeImage;
            public int biXPelsPerMeter;
            public int biYPelsPerMeter;
            public int biClrUsed;
            public int biClrImportant;
            public int colors;

            public BITMAPINFO(int width, int height, short bpp)
            {
                this.biSize = Marshal.SizeOf(typeof(BITMAPINFO));
                this.biWidth = width;

                // Negative height, so the bitmap will be top-down instead of bottom-up.
                this.biHeight = -height;
                this.biPlanes = 1;
                this.biBitCount = bpp;
                this.biCompression = 0;
                this.biSizeImage = 0;
                this.biXPelsPerMeter = 0;
                this.biYPelsPerMeter = 0;
                this.biClrUsed = 0;
                this.biClrImportant = 0;
                this.colors = 0;
            }

        }
    }
}
