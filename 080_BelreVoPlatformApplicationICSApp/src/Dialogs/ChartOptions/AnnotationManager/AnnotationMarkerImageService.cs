/*
 * Renders one small marker image per chart series marker style and caches the results for the
 * process lifetime. GetImages returns the cached dictionary, and on its first call builds it
 * through GenerateImages. GenerateImages runs the rendering on a dedicated chart dispatcher
 * thread. That thread loads a fixed one-point chart definition from XML and then, for each style
 * index, sets the series marker style and fetches the chart as an in-memory bitmap. Each bitmap is
 * decoded, given an alpha channel, has its opaque-white pixels made transparent, and is frozen
 * before being stored under its style index.
 */
namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.IO;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;
    using BelreVo.Interop.WelleDorUnicode;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Application.Threading;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model;
    using log4net;

    internal static class AnnotationMarkerImageService
    {
        /// <summary>
        /// Edge length of a marker image at BaseDpi; it is scaled by the machine DPI in
        /// GenerateImagesImpl.
        /// </summary>
        private const int BaseImageSizeInPixels = 18;
        private const int BaseDpi = 96;
        private static readonly ILog Log = LogManager.GetLogger(typeof(AnnotationMarkerImageService));
        /// <summary>
        /// Filled once by GetImages and never cleared, so the DPI in effect at the first call fixes
        /// the image size for the rest of the process.
        /// </summary>
        private static IDictionary<int, ImageSource> _cachedImages;
        /// <summary>
        /// Chart definition with a single series holding one X/Y data point, markers turned on, and
        /// plot margins, labels, headings and legend switched off, so a rendered bitmap shows
        /// essentially just the marker.
        /// </summary>
        private static readonly string Chart = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" +
                                       "<FDSChart xmlns = \"http://xml.belrevo.com/chart\">" +
                                       "<Version>0</Version>" +
                                       "<Action>Refresh</Action>" +
                                       "<FDSAppAttributes>" +
                                       "<Attr>DocumentDate = Wed Apr 04 14:47:36 2012</Attr>" +
                                       "<Attr>ObjectVersion = 2012, 3, 125, 004</Attr>" +
                                       "<Attr>ObjectBuildDate = Apr  2 2012</Attr>" +
                                       "</FDSAppAttributes>" +
                                       "<FDSAttributes>" +
                                       "<Attr>CanvasBGStyle = 0</Attr>" +
                                       "<Attr>MinimumSize = 0</Attr>" +
                                       "<Attr>NaturalSize = false</Attr>" +
                                       "<Attr>CanvasBGColor = 16777215</Attr>" +
                                       "<Attr>CanvasFGStyle = 5</Attr>" +
                                       "<Attr>NaturalX = 50</Attr>" +
                                       "<Attr>NaturalY = 50</Attr>" +
                                       "<Attr>FontPointBasis = 96</Attr>" +
                                       "<Attr>CanvasBGAlpha = 255.000000</Attr>" +
                                       "<Attr>CanvasBGGradientStyle = 0</Attr>" +
                                       "<Attr>ScreenRenderer = 1</Attr>" +
                                       "</FDSAttributes>" +
                                       "<FDSData ID = \"XData\"><DataType>TIME</DataType><Data ID = \"Time\"><DI>120000</DI></Data></FDSData>" +
                                       "<FDSData ID = \"YData\"><DataType>FLOAT</DataType><Data ID = \"Value\"><DI>3</DI></Data></FDSData>" +
                                       "<FDSSeries ID = \"Series\">" +
                                       "<FDSAppAttributes>" +
                                       "<Attr>SeriesNumber = 0</Attr>" +
                                       "<Attr>Label = Series</Attr>" +
                                       "</FDSAppAttributes>" +
                                       "<FDSAttributes>" +
                                       "<Attr>SeriesMarkerSize = 10.0</Attr>" +
                                       "<Attr>SeriesMarker = true</Attr>" +
                                       "<Attr>SeriesMarkerStyle = 0</Attr>" +
                                       "</FDSAttributes>" +
                                       "<FDSChildren>" +
                                       "<ChildId></ChildId>" +
                                       "<ChildId>XData</ChildId>" +
                                       "<ChildId>YData</ChildId>" +
                                       "</FDSChildren>" +
                                       "</FDSSeries>" +
                                       "<FDSPlot ID = \"FDSPlot\">" + 
                                       "<FDSAppAttributes>" +
                                       "<Attr>seriesId = 1</Attr>" +
                                       "<Attr>Label = FDSPlot</Attr>" +
                                       "</FDSAppAttributes>" + 
                                       "<FDSAttributes>" + 
                                       "<Attr>YLabelPosition = 4</Attr>" +
                                       "<Attr>PlotFGStyle = 5</Attr>" +
                                       "<Attr>PlotBGStyle = 1</Attr>" +
                                       "<Attr>XTicksPosition = 4</Attr>" +
                                       "<Attr>RightMargin = 0.000000</Attr>" +
                                       "<Attr>YLabel = false</Attr>" +
                                       "<Attr>ChartBGStyle = 1</Attr>" +
                                       "<Attr>Heading1 = false</Attr>" +
                                       "<Attr>Heading2 = false</Attr>" +
                                       "<Attr>BottomMargin = 0.000000</Attr>" +
                                       "<Attr>XAxisPosition = 4</Attr>" +
                                       "<Attr>YTicksPosition = 4</Attr>" +
                                       "<Attr>XLabel = false</Attr>" +
                                       "<Attr>YThreshMax = 3.010000</Attr>" +
                                       "<Attr>YAxisPosition = 4</Attr>" +
                                       "<Attr>YTickMode = 2</Attr>" +
                                       "<Attr>LeftMargin = 0.000000</Attr>" +
                                       "<Attr>XLabelPosition = 4</Attr>" +
                                       "<Attr>Legend = false</Attr>" +
                                       "<Attr>YTickOffset = 0.010000</Attr>" +
                                       "<Attr>YTitlePosition = 4</Attr>" +
                                       "<Attr>TopMargin = 0.000000</Attr>" +
                                       "<Attr>XTitlePosition = 4</Attr>" +
                                       "</FDSAttributes>" +
                                       "<FDSChildren>" +
                                       "<ChildId>FC_FDSPlot_Color_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_X_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_Y_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_Y2_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_Y3_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_Y4_AXIS</ChildId>" +
                                       "<ChildId>FC_FDSPlot_Size_AXIS</ChildId>" +
                                       "<ChildId>Series</ChildId>" +
                                       "</FDSChildren>" +
                                       "</FDSPlot>" +
                                       "</FDSChart>";

	    internal static IDictionary<int, ImageSource> GenerateImages(ICoordinator coord, IClientMachineSettings clientMachineSettings)
        {
            // The chart work runs inside the thread's Invoke, and the lambda's chart wrapper
            // argument is passed on to the implementation; the using block disposes the thread
            // once the dictionary has been returned.
            using (var thread = new AlvatecChartDispatcherThread("Annotation Marker Image Service"))
                return thread.Invoke(chart => GenerateImagesImpl(chart, clientMachineSettings));
        }

        private static IDictionary<int, ImageSource> GenerateImagesImpl(IChartWrapper chartWrapper, IClientMachineSettings clientMachineSettings)
        {
            Contract.Requires(clientMachineSettings != null);
            Contract.Requires(chartWrapper != null);

            // Scales the base size by DPI over 96: at 96 DPI the image is 18 pixels square, at 192
            // DPI the ratio is 2 and it is 36.
            var size = (int)(BaseImageSizeInPixels * (clientMachineSettings.GetDpi() / BaseDpi));
            var images = new Dictionary<int, ImageSource>();
            // The XML must be loaded before the loop, because each iteration only changes the
            // series marker style on this already-loaded chart.
            chartWrapper.ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "SetXMLString", Chart);

            // Style indices 0 through 24 are rendered, 25 in all, and each index becomes the
            // dictionary key for its image.
            for (var i = 0; i < 25; ++i)
            {
                chartWrapper.SetAttribute("Series", SetFlags.SET_NO_FLAGS, "SeriesMarkerStyle", i);
                // The chart returns a device-independent bitmap of size by size pixels as bytes,
                // which the stream wraps for the BMP decoder.
                using (var ms = new MemoryStream(chartWrapper.ObjectAction<byte[]>("", ActionFlags.ACTION_NO_FLAGS, "InlineDIB", new[] { size, size })))
                {
                    try
                    {
                        // The decoded Bgr32 frame has no alpha, so it is converted to Bgra32
                        // before being wrapped in a WriteableBitmap whose pixels can be rewritten.
                        var writable = new WriteableBitmap(new ColorConvertedBitmap(new BmpBitmapDecoder(ms,
                                                                                                  BitmapCreateOptions.IgnoreColorProfile,
                                                                                                  BitmapCacheOption.OnLoad).Frames[0],
                                                                                 new ColorContext(PixelFormats.Bgr32),
                                                                                 new ColorContext(PixelFormats.Bgra32),
                                                                                 PixelFormats.Bgra32));

                        // One int per pixel holds a Bgra32 value; the stride passed to CopyPixels
                        // and WritePixels is the bitmap's own back-buffer stride.
                        var pixels = new int[writable.PixelHeight * writable.PixelWidth];
                        writable.CopyPixels(pixels, writable.BackBufferStride, 0);
                        for (var height = 0; height < writable.PixelHeight; ++height)
                        {
                            for (var width = 0; width < writable.PixelWidth; ++width)
                            {
                                // An int of -1 has every bit set, which in Bgra32 is opaque white;
                                // these pixels become 0, fully transparent, so only the marker
                                // shape stays visible.
                                if (pixels[height * writable.PixelWidth + width] == -1)
                                    pixels[height * writable.PixelWidth + width] = 0;
                            }
                        }
                        writable.WritePixels(new System.Windows.Int32Rect(0, 0, writable.PixelWidth, writable.PixelHeight), pixels, writable.BackBufferStride, 0);
                        // Freezing makes the bitmap read-only and usable from threads other than
                        // the chart thread that created it, including the UI thread.
                        writable.Freeze();
                        images.Add(i, writable);
                    }
                    catch (Exception ex)
                    {
                        // A style whose bitmap fails to decode or convert is logged and skipped,
                        // so the returned dictionary may lack that index while the remaining
                        // styles are still rendered.
                        Log.LogException(ex);
                    }
                }
            }

            return images;
        }

        internal static IDictionary<int, ImageSource> GetImages(ICoordinator coord, IClientMachineSettings clientMachineSettings)
        {
            // The cache check is a plain null test; the first successful call builds the
            // dictionary and later calls return the same instance without re-rendering.
            if (_cachedImages == null)
                _cachedImages = GenerateImages(coord, clientMachineSettings);

            return _cachedImages;
        }
    }
}
