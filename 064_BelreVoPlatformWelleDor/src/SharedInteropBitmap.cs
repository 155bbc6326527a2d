using System;
using System.Windows.Interop;
using System.Windows.Media;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// A bitmap backed by a memory mapped file and shared directly between .NET and native GDI code.
    /// </summary>
    internal class SharedInteropBitmap : IDisposable
    {
        private uint _size;
        private Guid _guid;
        private SafeMemoryMappedFileHandle _fileHandle;

        /// <summary>
        /// Gets the native HBitmap.
        /// </summary>
        public SafeHBitmap HBitmap { get; private set; }

        /// <summary>
        /// Gets the .NET bitmap.
        /// </summary>
        public InteropBitmap InteropBitmap { get; private set; }

        /// <summary>
        /// Initializes a new instance of the SharedInteropBitmap class.
        /// </summary>
        /// <param name="width">Bitmap width.</param>
        /// <param name="height">Bitmap height.</param>
        /// <exception cref="System.ComponentModel.Win32Exception">Thrown if there is an error creating the file mapping or bitmap.</exception>
        public SharedInteropBitmap(int width, int height)
        {
            // GDI and WPF have the same bits per pixel.
            width = Math.Max(1, width);
            // Both sizes are clamped to at least 1, so a zero or negative layout size still
            // produces a 1x1 bitmap instead of throwing.
            height = Math.Max(1, height);
            _size = SafeHBitmap.GetSize(width, height, 32);
            // A fresh GUID names each mapping, so two bitmaps never open the same named section by
            // accident.
            _guid = Guid.NewGuid();
            
            _fileHandle = new SafeMemoryMappedFileHandle(_guid.ToString(), _size, SafeMemoryMappedFileHandle.FileMapProtection.PageReadWrite);
            // The section memory is unmanaged and invisible to the GC; registering its size lets
            // collection pressure reflect it. The same amount is removed in Dispose.
            GC.AddMemoryPressure(_size);

            HBitmap = new SafeHBitmap(_fileHandle, width, height, 32);
            // The WPF bitmap reads the same section GDI writes into, using the same 32-bit stride;
            // Bgr32 ignores the fourth byte, so the alpha GDI leaves there has no effect.
            InteropBitmap = Imaging.CreateBitmapSourceFromMemorySection(_fileHandle.DangerousGetHandle(), width, height, PixelFormats.Bgr32, (int)SafeHBitmap.GetStride(width, 32), 0) as InteropBitmap;
        }

        /// <summary>
        /// Finalizes an instance of the SharedInteropBitmap class.
        /// </summary>
        ~SharedInteropBitmap()
        {
            Dispose(false);
        }

        /// <summary>
        /// Releases resources.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases both unmanaged and optionally managed resources.
        /// </summary>
        /// <param name="disposing">Whether to release managed resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // Handles are only disposed on an explicit Dispose; a finalizer run leaves them to
            // their own SafeHandle finalization.
            if (disposing)
            {
                // Free managed resources
                if (HBitmap != null)
                {
                    HBitmap.Dispose();
                }

                if (_fileHandle != null)
                {
                    _fileHandle.Dispose();
                }

                HBitmap = null;
                _fileHandle = null;
                InteropBitmap = null;
            }

            // Free unmanaged resources
            if (_size > 0)
            {
                GC.RemoveMemoryPressure(_size);
            }
            // Setting the size to 0 makes a second call remove no further pressure, so Dispose
            // followed by the finalizer does not subtract twice.
            _size = 0;
        }
    }
}
