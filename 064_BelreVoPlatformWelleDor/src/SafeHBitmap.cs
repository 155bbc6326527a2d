using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Safe wrapper for GDI HBitmap handles
    /// </summary>
    internal class SafeHBitmap : SafeGDIObject
    {
        /// <summary>
        /// DIB_RGB_COLORS constant.
        /// </summary>
        private const uint DIB_RGB_COLORS = 0;

        /// <summary>
        /// Creates a DIB that applications can write to directly.
        /// </summary>
        /// <param name="hdc">Device context to creat the bitmap for.</param>
        /// <param name="pbmi">BITMAPINFO structure which contains the information needed to create the DIB.</param>
        /// <param name="pila">The type of palette consists of values from the DIB_Color_Mode enumeration.</param>
        /// <param name="ppvBits">A pointer to the location of the DIB bit values by this method.</param>
        /// <param name="hSection">A memory-mapped file handle that is specified, or NULL.</param>
        /// <param name="dwOffset">The offset from the beginning of hSection that the bitmap data begins , if hSection is specified.</param>
        /// <returns>
        /// If the function succeeds, the return value is a handle to the newly created DIB
        /// </returns>
        [DllImport("gdi32.dll", SetLastError=true)]
        private static extern IntPtr CreateDIBSection([In] IntPtr hdc, [In] ref BITMAPINFO pbmi, [In] uint pila, out IntPtr ppvBits, [In] SafeMemoryMappedFileHandle hSection, [In] uint dwOffset);

        /// <summary>
        /// Bitmap data structure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 2)]
        private struct BITMAPINFO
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
            public int colors;

            public BITMAPINFO(uint width, uint height, short bpp)
            {
                // Marshal.SizeOf counts the trailing colors field as well, so biSize is 44 rather
                // than the bare 40-byte header; the structure is passed by reference to
                // CreateDIBSection.
                biSize = Marshal.SizeOf(typeof(BITMAPINFO));
                biWidth = (int)width;
                // A negative height makes the DIB top-down, so row 0 is the top row, matching the
                // row order the WPF bitmap reads from the same section.
                biHeight = -(int)height; // top down
                biPlanes = 1; // must be 1
                biBitCount = bpp;
                biCompression = 0; // uncompressed
                biSizeImage = 0;
                biXPelsPerMeter = 0;
                biYPelsPerMeter = 0;
                biClrUsed = 0;
                biClrImportant = 0;
                colors = 0; // NA
            }
        }

        /// <summary>
        /// Gets the width.
        /// </summary>
        public int Width { get; private set; }

        /// <summary>
        /// Gets the height.
        /// </summary>
        public int Height { get; private set; }

        /// <summary>
        /// Gets the number of bytes a row takes up in the buffer.
        /// </summary>
        /// <param name="width">Image width.</param>
        /// <param name="bpp">Bits per pixel (8, 24, or 32).</param>
        /// <exception cref="System.ArgumentOutOfRangeException">Thrown if one of the sizes is less than 0.</exception>
        /// <returns>Stride.</returns>
        public static uint GetStride(int width, short bpp)
        {
            // Only width is checked here; bpp is divided by 8 with integer division, so a value
            // below 8 gives a stride of 0 before the padding is added.
            if (width < 0)
            {
                throw new ArgumentOutOfRangeException("width");
            }

            // Rows are padded to a multiple of 4 bytes. Example: width 5 at 24 bpp gives 3 * 5 =
            // 15 bytes, rounded up to 16; at 32 bpp every row is already aligned (5 * 4 = 20).
            return (uint)(((bpp / 8 * width) + 3) & ~3);
        }

        /// <summary>
        /// Gets the buffer size in bytes.
        /// </summary>
        /// <param name="width">Image width.</param>
        /// <param name="height">Image height.</param>
        /// <param name="bpp">Bits per pixel (8, 24, or 32).</param>
        /// <exception cref="System.ArgumentOutOfRangeException">Thrown if one of the sizes is less than 0.</exception>
        /// <returns>Buffer size in bytes.</returns>
        public static uint GetSize(int width, int height, short bpp)
        {
            if (width < 0)
            {
                throw new ArgumentOutOfRangeException("width");
            }

            if (height < 0)
            {
                throw new ArgumentOutOfRangeException("height");
            }

            // Example: width 100, height 50 at 32 bpp gives 400 * 50 = 20000 bytes. The product is
            // unsigned and is not checked for overflow.
            return GetStride(width, bpp) * (uint)height;
        }

        /// <summary>
        /// Creates a new HBitmap.
        /// </summary>
        /// <param name="file">Memory-mapped file handle to back the bitmap buffer with.</param>
        /// <param name="width">Bitmap width.</param>
        /// <param name="height">Bitmap height</param>
        /// <param name="bpp">Bits per pixel (8, 24, or 32).</param>
        /// <exception cref="System.ArgumentOutOfRangeException">Thrown if one of the sizes is less than 0.</exception>
        /// <exception cref="System.ComponentModel.Win32Exception">Thrown if the bitmap could not be allocated..</exception>
        public SafeHBitmap(SafeMemoryMappedFileHandle file, int width, int height, short bpp) 
            : base(IntPtr.Zero, true)
        {
            if (width < 0)
            {
                throw new ArgumentOutOfRangeException("width");
            }

            if (height < 0)
            {
                throw new ArgumentOutOfRangeException("height");
            }

            // Width and Height are set before the handle is created, so they hold the requested
            // size even when creation then throws.
            Width = width;
            Height = height;

            IntPtr pvBits;
            // The header is built with the 32-bit unsigned width and height; the checks above keep
            // the casts from wrapping negative values.
            BITMAPINFO bi = new BITMAPINFO((uint)width, (uint)height, bpp);

            // Passing the mapping handle with offset 0 makes GDI draw straight into the mapped
            // memory rather than into its own allocation, so anything else mapping the same
            // section sees the same pixels.
            SetHandle(CreateDIBSection(IntPtr.Zero, ref bi, DIB_RGB_COLORS, out pvBits, file, 0));

            // CreateDIBSection returns null on failure; Win32Exception picks up the last error
            // because the import sets SetLastError.
            if (IsInvalid)
            {
                throw new System.ComponentModel.Win32Exception();
            }
        }
    }
}
