using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media.Imaging;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.WelleDor.Interop;

namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication
{
    /// <summary>
    /// Renders the current chart into a cached native bitmap and hands back a BitmapSource, running
    /// synchronously despite the Async method names.
    /// </summary>
    class BitmapChartSpooler : ISpoolChart
    {
        #region IServiceProvider
        IServiceProvider Services { get; set; }
        #endregion

        /// <summary>
        /// Kept between spools and reused only while width, height and DPI all match the request.
        /// </summary>
        SafeHBitmap _hBitmapBuffer;

        #region ISpoolChart

        public event SpoolChartCompletedHandler SpoolChartCompleted;

        public BitmapChartSpooler(IServiceProvider services)
        {
            if (services == null)
                throw new ArgumentNullException("services");

            Services = services;
        }

        public void SpoolChartAsync(Size imageSize, int imageDpi)
        {
            SpoolChartAsync(imageSize, imageDpi, null);
        }

        /// <summary>
        /// The completed event is raised on the caller's thread before this method returns.
        /// </summary>
        public void SpoolChartAsync(Size imageSize, int imageDpi, object userState)
        {
            RaiseSpoolChartCompleted(SpoolChartImpl(imageSize, imageDpi, userState));
        }
        #endregion
        #region BitmapBuffer Implementation Elements

        /// <summary>
        /// Returns null when either dimension converts to the NA value or when allocation fails
        /// twice.
        /// </summary>
        private SafeHBitmap GetOrCreateBitmapBuffer(Size imageSize, int imageDpi)
        {
            int imageWidth = NaConvert.Convert<int>(imageSize.Width);
            if (NA.Val == imageWidth)
                return null;

            int imageHeight = NaConvert.Convert<int>(imageSize.Height);
            if (NA.Val == imageHeight)
                return null;

            // Test the cached bitmap was sucessfully allocated and if it's the same image
            // size that we're currently trying to spool. NOTE: We only allocate memory for
            // the bitmaps that we need, we do not recycle them because of the spool size
            // can vary greatly resulting in unecessarily large amounts of allocated and idle memory.
            if (_hBitmapBuffer == null || _hBitmapBuffer.Width != imageWidth || _hBitmapBuffer.Height != imageHeight || _hBitmapBuffer.DPI != imageDpi)
            {
                // Dispose and de-reference the previous (useless) bitmap
                // NOTE: It's worth it to forcibly de-reference and allow the garbage collector to delay calling the object
                // finalizer indefinitely. This ties up that the memory block from the OS, but it allows us to completely defer
                // the clean up initiation until after we're done initializing the next bitmap. This helps avoid situations
                // where we can take advantage of the memory savings of deferring cleanup.
                if (_hBitmapBuffer != null)
                {
                    // The old buffer is released before allocating the new one so both are never
                    // held at once.
                    _hBitmapBuffer.Dispose();
                    _hBitmapBuffer = null;
                }

                Func<SafeHBitmap> funcAlloc = () => new SafeHBitmap(imageWidth, imageHeight, imageDpi);
                try
                {
                    _hBitmapBuffer = funcAlloc();
                }
                catch (Win32Exception ex)
                {
                    AtlasLogger.Warn("Initial allocation failed. Trying to reclaim memory to then try a second time.", ex);
                    // Collecting and running finalizers lets released native bitmaps free their
                    // memory before the single retry.
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    try
                    {
                        _hBitmapBuffer = funcAlloc();
                    }
                    catch (Win32Exception ex2)
                    {
                        AtlasLogger.Error("Second allocation failed.", ex2);
                        // Leaving the field null makes the next call try to allocate again instead
                        // of reusing a failed buffer.
                        _hBitmapBuffer = null;
                    }
                }
            }

            return _hBitmapBuffer;
        }

        #endregion

        #region Synchronous Implementation

        private SpoolChartCompletedEventArgs SpoolChartImpl(Size imageSize, int imageDpi, object userState)
        {
            IChartWrapper dotnetChart = Services.GetServiceOrThrow<IChartWrapper>();

            // Pre-load the buffer and verify it was properly allocated
            SafeHBitmap bitmap = GetOrCreateBitmapBuffer(imageSize, imageDpi);
            // The event still fires on failure, carrying a null image with the caller's userState.
            if (bitmap == null)
                return new SpoolChartCompletedEventArgs(null, userState);

            dotnetChart.RenderToBitmap(bitmap);

            // Wrapped in a delegate so the retry after reclaiming memory repeats exactly the same
            // copy.
            Func<BitmapSource> funcCreateBitmap = () => bitmap.CreateBitmapSource();

            BitmapSource buffer;
            try
            {
                buffer = funcCreateBitmap();
            }
            catch (OutOfMemoryException ex)
            {
                AtlasLogger.Warn("Initial allocation failed. Trying to reclaim memory to then try a second time.", ex);
                GC.Collect();
                GC.WaitForPendingFinalizers();
                try
                {
                    buffer = funcCreateBitmap();
                }
                catch (OutOfMemoryException ex2)
                {
                    AtlasLogger.Error("Second allocation failed.", ex2);
                    // A null image here means the chart was rendered but could not be copied out
                    // of the native buffer.
                    buffer = null;
                }
            }
            return new SpoolChartCompletedEventArgs(buffer, userState);
        }

        #endregion

        #region RaiseSpoolChartCompleted

        private void RaiseSpoolChartCompleted(SpoolChartCompletedEventArgs e)
        {
            // Copied to a local so a handler unsubscribing on another thread cannot null the event
            // between the check and the call.
            SpoolChartCompletedHandler temp = SpoolChartCompleted;
            if (temp != null)
                temp(this, e);
        }

        #endregion
    }
}
